Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Optimises PPK settings by testing multiple configurations across all event epochs
''' Goal: Maximize fixed-rate percentage while minimizing "other" epochs
''' 
''' Stages (one <see cref="RunWave"/> each; the flight ladders run concurrently,
''' each flight optimised independently from the shared baseline):
'''   1 Baseline Run          - user-configured settings + previous-best warm start
'''   2 Direction &amp; Signals  - processing direction, frequency configuration and
'''                            broadcast GPS L2C signal (L2X)
'''   3 Elevation Mask Grid   - wide elevation-mask sweep
'''   4 Refine &amp; Re-validate - fine elevation refinement plus every direction option
'''   5 SNR Mask Adjustment   - per-signal SNR masks, gated on observed SNR
'''   6 Navigation File Evaluation - keeps or drops the merged broadcast-nav file set
''' </summary>
Public Class PPKOptimiser
    Implements IDisposable

    Dim _rnx2rtkpExe As String
    Dim _baseConfigFile As String
    Dim _outputDirectory As String
    Dim _preferences As PreferencesData
    Dim _eventEpochs As List(Of Double)
    Public Property RoverObsFile As String
    Public Property BaseObsFile As String
    Public Property NavigationFiles As String()
    ''' <summary>
    ''' Processing start time (overrides config file when running drone file segments)
    ''' </summary>
    Public Property StartTime As DateTime
    ''' <summary>
    ''' Processing end time (overrides config file when running drone file segments)
    ''' </summary>
    Public Property EndTime As DateTime
    ''' <summary>
    ''' Base station latitude (overrides config file for CUSTOM base stations)
    ''' </summary>
    Public Property BaseLatitude As Double?
    ''' <summary>
    ''' Base station longitude (overrides config file for CUSTOM base stations)
    ''' </summary>
    Public Property BaseLongitude As Double?
    ''' <summary>
    ''' Base station height (overrides config file for CUSTOM base stations)
    ''' </summary>
    Public Property BaseHeight As Double?

    Dim _bestConfig As ConfigResult
    Dim _allResults As New List(Of ConfigResult)
    Dim _passCounter As Integer = 0
    Dim ReadOnly _resultsLock As New Object ' Thread safety for _allResults and _passCounter

    ' Every registered run's rendered config and nav-file set, so that an
    ' identical candidate is skipped instead of being run again.
    Dim ReadOnly _configSignatures As New Dictionary(Of String, Integer) ' Rendered config + nav-file set -> pass number

    Private Class ProgressToken
        Public Done As Boolean
    End Class
    Private _progressOwner As ProgressToken = Nothing
    Private ReadOnly _progressLock As New Object

    ' SNR observation availability of rover and base: gates SNR-mask
    ' candidates that no observed value can be below a threshold of.
    Dim _roverSnrScan As RinexQuickScan.SnrSummary
    Dim _baseSnrScan As RinexQuickScan.SnrSummary
    Dim _snrScansLoaded As Boolean = False
    ''' <summary>
    ''' Suffix for the report and log lines of the current optimisation instance
    ''' </summary>
    Public Property ReportSuffix As String = ""
    ' The per-flight default config (default.conf): when present, the baseline
    ' run starts from it instead of the catch-all config.
    Public Property DefaultConfigFile As String
    ' This flight's default.conf from the previous full-mission run as it stood
    ' when processing started, if present.  Stage 1 re-runs it (together with the
    ' navigation-file set annotated in it) alongside the general configuration so
    ' that reprocessing after adding data reproduces the previously achieved result.
    Public Property WarmStartConfigFile As String
    ' Ensemble of warnings
    Private _EphemerisWarnings As New List(Of String)
    Public ReadOnly Property EphemerisWarnings As List(Of String)
        Get
            Return _EphemerisWarnings
        End Get
    End Property
    Public Property FlightSpans As List(Of FlightSpan)
    Private _flightResults As List(Of FlightResult)
    ReadOnly Property FlightResults As List(Of FlightResult)
        Get
            Return _flightResults
        End Get
    End Property

    ' Active child optimisers for the multi-flight ladders, so a cancellation can
    ' reach the ladders currently running rnx2rtkp.exe.
    Private ReadOnly _activeChildren As New List(Of PPKOptimiser)
    Private _cancellationRequested As Boolean = False

    ''' <summary>
    ''' Set once a pass reaches the target fixed rate: the remaining runs of this
    ''' optimiser are stopped
    ''' </summary>
    Private _targetReached As Boolean = False

    Private ReadOnly Property IsMultiFlight As Boolean
        Get
            ' A single span is processed as one file, without a ladder.
            Return FlightSpans IsNot Nothing AndAlso FlightSpans.Count > 1
        End Get
    End Property

    Private Class WaveCandidate
        Public Property Description As String
        Public Property Params As Dictionary(Of String, String)
        Public Property NavFiles As String() = Nothing
        Public Property BaseConfigOverride As String = Nothing
    End Class

    Private Class FlightRunContext
        Public Index As Integer
        Public Span As FlightSpan
        Public ProcessingType As String
        ''' <summary>
        ''' -1 means no seconds seen yet, so the first report can never look like a backward step.
        ''' </summary>
        Public LastSeconds As Integer = -1
        Public Backward As Boolean
    End Class

    ' One ladder's event forwarding to the mission-level host.  While a wave is
    ' running, the per-flight progress percentage follows the ladder's completed
    ' passes within the wave.
    Private Class ChildEventForwarder
        Private ReadOnly _parent As PPKOptimiser
        Private ReadOnly _span As FlightSpan
        Private ReadOnly _flightIndex As Integer
        Private _context As FlightRunContext
        Private _waveSize As Integer = 0
        Private _waveCompleted As Integer = 0
        Private _waveMaxPercent As Integer = 0

        Public Sub New(parent As PPKOptimiser, span As FlightSpan, flightIndex As Integer)
            _parent = parent
            _span = span
            _flightIndex = flightIndex
        End Sub

        Public Sub Attach(child As PPKOptimiser)
            AddHandler child.PassStarted, AddressOf OnChildPassStarted
            AddHandler child.PassCompleted, AddressOf OnChildPassCompleted
            AddHandler child.ProgressUpdated, AddressOf OnChildProgressUpdated
            AddHandler child.PassProgressUpdated, AddressOf OnChildPassProgress
            AddHandler child.WaveStarted, AddressOf OnChildWaveStarted
        End Sub

        Public Sub Detach(child As PPKOptimiser)
            RemoveHandler child.PassStarted, AddressOf OnChildPassStarted
            RemoveHandler child.PassCompleted, AddressOf OnChildPassCompleted
            RemoveHandler child.ProgressUpdated, AddressOf OnChildProgressUpdated
            RemoveHandler child.PassProgressUpdated, AddressOf OnChildPassProgress
            RemoveHandler child.WaveStarted, AddressOf OnChildWaveStarted
        End Sub

        ' Each wave starts a new count: completed passes drive the percentage.
        Private Sub OnChildWaveStarted(totalRuns As Integer)
            _waveSize = totalRuns
            _waveCompleted = 0
            _waveMaxPercent = 0
            _parent.ForwardChildWaveStarted(_flightIndex, totalRuns)
        End Sub

        Private Sub OnChildPassProgress(flightIndex As Integer, passNumber As Integer, windowFraction As Double, q As Integer)
            _parent.ForwardChildPassProgress(_flightIndex, passNumber, windowFraction, q)
        End Sub

        Private Sub OnChildPassStarted(passNumber As Integer, description As String)
            _context = New FlightRunContext With {.Index = _flightIndex, .Span = _span}
            _parent.ForwardChildPassStarted(passNumber, String.Format("Flight {0}: {1}", _span.ShortLabel, description))
        End Sub

        Private Sub OnChildProgressUpdated(seconds As Integer, timestamp As DateTime, quality As String, processingType As String)
            Dim percent As Integer
            If _waveSize > 0 Then
                ' Completed passes plus the reporting pass's position within
                ' the flight's time window
                Dim flightDuration = _span.DurationSeconds
                Dim fraction As Double
                If flightDuration > 0 Then
                    ' Example: 4 runs in the wave, 1 completed, and the reporting pass half-way
                    ' through the flight gives (1 + 0.5) / 4 = 37.5%, reported as 38.
                    fraction = Math.Min(1, Math.Max(0, seconds / flightDuration))
                Else
                    fraction = 0
                End If
                percent = CInt(Math.Min(100, (_waveCompleted + fraction) / _waveSize * 100))
                ' Within a wave the flight percentage only moves forward
                percent = Math.Max(percent, _waveMaxPercent)
                _waveMaxPercent = percent
            Else
                ' A change of processing type means a different pass, so the direction tracking
                ' starts again.
                If _context Is Nothing OrElse _context.ProcessingType <> processingType Then
                    _context = New FlightRunContext With {.Index = _flightIndex, .Span = _span}
                End If
                _context.ProcessingType = processingType
                percent = ComputeFlightPercent(seconds, _context)
            End If

            _parent.ForwardChildFlightProgress(_flightIndex, _span.ShortLabel, percent, timestamp, quality)
        End Sub

        Private Sub OnChildPassCompleted(result As ConfigResult)
            ' PassCompleted arrives from several wave threads at once, hence the atomic increment.
            Threading.Interlocked.Increment(_waveCompleted)
            ' A copy is made so the child's own result keeps its undecorated description.
            Dim flightResult As New ConfigResult With {
                .PassNumber = result.PassNumber,
                .Description = String.Format("Flight {0}: {1}", _span.ShortLabel, result.Description),
                .ConfigFile = result.ConfigFile,
                .OutputFile = result.OutputFile,
                .ProcessedEpochs = result.ProcessedEpochs,
                .FixedRatePercent = result.FixedRatePercent,
                .TotalEvents = result.TotalEvents,
                .FixedEvents = result.FixedEvents,
                .FloatEvents = result.FloatEvents,
                .OtherEvents = result.OtherEvents,
                .AverageSatelliteCount = result.AverageSatelliteCount,
                .MeanEventSd = result.MeanEventSd,
                .NavFiles = result.NavFiles,
                .ElapsedSeconds = result.ElapsedSeconds,
                .Success = result.Success
            }
            _parent.ForwardChildPassCompleted(flightResult)
        End Sub
    End Class
#Region "Constructors & Optimisation Engine"
    ''' <summary>
    ''' Constructor for single file optimations
    ''' </summary>
    ''' <param name="rnx2rtkpExePath"></param>
    ''' <param name="preferences"></param>
    ''' <param name="baseConfigPath"></param>
    ''' <param name="outputDir"></param>
    ''' <param name="eventEpochs"></param>
    Public Sub New(rnx2rtkpExePath As String, preferences As PreferencesData, baseConfigPath As String, outputDir As String, eventEpochs As List(Of Double))
        _rnx2rtkpExe = rnx2rtkpExePath
        _preferences = preferences
        _baseConfigFile = baseConfigPath
        _outputDirectory = outputDir
        _eventEpochs = eventEpochs
        If Not IO.Directory.Exists(_outputDirectory) Then
            IO.Directory.CreateDirectory(_outputDirectory)
        End If
    End Sub
    ''' <summary>
    ''' Run the complete optimisation process
    ''' Single flight: the staged optimisation passes.
    ''' Multi-flight: every flight optimised independently, then combined into
    ''' one mission result.  Returns the best result.
    ''' </summary>
    Public Function RunOptimisation() As ConfigResult
        If IsMultiFlight Then
            Console.WriteLine("======================================")
            Console.WriteLine(String.Format("PPK Optimisation Starting: {0} flights, optimised independently in parallel", FlightSpans.Count))
            Console.WriteLine(String.Format("Process pool: up to {0} concurrent runs shared across all flights", ProcessPool.MaxConcurrentProcesses))
            Console.WriteLine("======================================")
            RunFlightLadders()
            Dim missionBest = BuildMissionResult()
            ' Passes are recorded only in the child optimisers, and only they check ephemeris
            ' coverage. The mission report therefore holds only the per-flight results section.
            WriteOptimisationReport()
            Return missionBest
        End If
        Return RunOptimisationPasses()
    End Function

    ''' <summary>
    ''' Optimises every flight of a multi-flight mission independently, each in
    ''' its own thread against a shared process pool.  The key (pos1-soltype)
    ''' and the common settings are tuned per flight - no mission-wide key
    ''' commitment.  Events are forwarded to this (mission-level) optimiser,
    ''' flight-prefixed.
    ''' </summary>
    Private Sub RunFlightLadders()
        ' One preallocated result per flight; each ladder writes only its own entry, so no lock is
        ' needed.
        _flightResults = FlightSpans.Select(Function(s) New FlightResult With {.Span = s, .Stats = New PosFileStats}).ToList()

        ' One task per flight. The external runs of all flights compete for the same ProcessPool
        ' slots.
        Dim tasks = Enumerable.Range(0, FlightSpans.Count).
            Select(Function(i) Task.Run(Sub() RunFlightLadder(i))).ToArray()

        Try
            Task.WaitAll(tasks)
        Catch ex As AggregateException
            If _cancellationRequested Then
                Throw New OperationCanceledException("Optimisation was cancelled")
            End If
            Throw ex.InnerExceptions.First()
        End Try
    End Sub

    ''' <summary>
    ''' Optimises one flight of the mission.  Each flight runs an independent
    ''' optimiser, started from the same default config as the mission and
    ''' warm-started with this flight's config from the last full-mission run
    ''' when one exists.
    ''' </summary>
    Private Sub RunFlightLadder(flightIndex As Integer)
        If _cancellationRequested Then
            Throw New OperationCanceledException("Optimisation was cancelled")
        End If

        Dim flightResult = _flightResults(flightIndex)
        Dim span = flightResult.Span

        Dim child As New PPKOptimiser(_rnx2rtkpExe, _preferences, _baseConfigFile, _outputDirectory, span.EventEpochs)
        child.ReportSuffix = span.ShortLabel
        ' The flight's optimiser starts from the same default config; a per-flight
        ' config left by the last full-mission run warm-starts it
        child.DefaultConfigFile = DefaultConfigFile
        ' Invalid file-name characters are removed from the label and the pieces joined with '_'.
        ' Example: label "A:1" gives def_A_1.conf.
        Dim perFlightDefault = IO.Path.Combine(IO.Path.GetDirectoryName(_baseConfigFile),
            String.Format("def_{0}.conf", String.Join("_", span.ShortLabel.Split(IO.Path.GetInvalidFileNameChars()))))
        If IO.File.Exists(perFlightDefault) Then
            child.WarmStartConfigFile = perFlightDefault
        End If
        ' A flight with its own observation file uses it; otherwise the mission rover file is
        ' used.
        child.RoverObsFile = If(span.ObsPath, RoverObsFile)
        child.BaseObsFile = BaseObsFile
        child.NavigationFiles = NavigationFiles
        child.StartTime = span.StartTime
        ' The -te argument is written without fractions of a second. Rounding the end up keeps the
        ' last partial second inside the run window.
        child.EndTime = ProcessingManager.CeilingToWholeSecond(span.EndTime)
        child.BaseLatitude = BaseLatitude
        child.BaseLongitude = BaseLongitude
        child.BaseHeight = BaseHeight

        Dim forwarder = New ChildEventForwarder(Me, span, flightIndex)
        forwarder.Attach(child)
        ' The child is registered before the flag is checked again. A Cancel that ran its child
        ' loop before the Add is then still caught by the check below.
        SyncLock _activeChildren
            _activeChildren.Add(child)
        End SyncLock
        If _cancellationRequested Then child.Cancel()

        Try
            Dim ladderBest As ConfigResult = Nothing
            Try
                ladderBest = child.RunOptimisation()
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                Logging.Logger.Error(ex, String.Format("Flight {0}: processing failed", span.Label))
                RaiseEvent FlightFailed(flightIndex, span.ShortLabel, ex.Message)
                ' Returning here still runs the Finally, but FlightCompleted is not raised for a
                ' failed flight.
                Return
            End Try

            ' A ladder whose baseline was stopped or failed can return Nothing; the flight then
            ' keeps zero stats.
            If ladderBest IsNot Nothing Then
                flightResult.Winner = ladderBest
                flightResult.Stats = New PosFileStats With {
                    .TotalEvents = ladderBest.TotalEvents,
                    .FixedEvents = ladderBest.FixedEvents,
                    .FloatEvents = ladderBest.FloatEvents,
                    .OtherEvents = ladderBest.OtherEvents,
                    .FixedRatePercent = ladderBest.FixedRatePercent,
                    .AverageSatelliteCount = ladderBest.AverageSatelliteCount
                }
                Console.WriteLine(String.Format("Flight {0}: best fixed rate {1:F2}% ({2})",
                                                span.Label, ladderBest.FixedRatePercent, ladderBest.Description))
            End If

            RaiseEvent FlightCompleted(flightIndex, span.ShortLabel,
                            flightResult.Stats.FixedRatePercent,
                            flightResult.Stats.FixedEvents, flightResult.Stats.TotalEvents)
        Finally
            SyncLock _activeChildren
                _activeChildren.Remove(child)
            End SyncLock
            forwarder.Detach(child)
            ' Dispose sets the child's cancel flag, which has no effect once its ladder has
            ' returned.
            child.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Assembles the mission-level result from the per-flight winners: their
    ''' outputs are concatenated into one trajectory file (header lines from the
    ''' first flight only) and their event counts summed.
    ''' </summary>
    Private Function BuildMissionResult() As ConfigResult
        Dim missionPos As String = IO.Path.Combine(IO.Path.GetDirectoryName(_baseConfigFile), "combined_mission.pos")
        Try
            Using writer As New IO.StreamWriter(missionPos)
                Dim first As Boolean = True
                For Each flightResult In _flightResults
                    If flightResult.Winner Is Nothing OrElse Not IO.File.Exists(flightResult.Winner.OutputFile) Then
                        Continue For
                    End If
                    For Each line In IO.File.ReadLines(flightResult.Winner.OutputFile)
                        ' '%' header lines are copied only from the first flight actually written.
                        ' A flight without a winner or output file is skipped and does not use up
                        ' the header.
                        If first OrElse Not line.StartsWith("%") Then
                            writer.WriteLine(line)
                        End If
                    Next
                    first = False
                Next
            End Using
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed writing the combined mission trajectory")
        End Try

        Dim missionBest As New ConfigResult With {
            .PassNumber = 0,
            .Description = "Per-flight optimisation",
            .ConfigFile = Nothing,
            .OutputFile = missionPos,
            .ProcessedEpochs = New IndexedPositionCollection
        }
        missionBest.TotalEvents = _flightResults.Sum(Function(fr) fr.Stats.TotalEvents)
        missionBest.FixedEvents = _flightResults.Sum(Function(fr) fr.Stats.FixedEvents)
        missionBest.FloatEvents = _flightResults.Sum(Function(fr) fr.Stats.FloatEvents)
        missionBest.OtherEvents = _flightResults.Sum(Function(fr) fr.Stats.OtherEvents)
        ' The mission counts as successful only if every flight has a successful winner.
        missionBest.Success = _flightResults.All(Function(fr) fr.Winner IsNot Nothing AndAlso fr.Winner.Success)
        If missionBest.TotalEvents > 0 Then
            ' The rate comes from the summed counts, not from averaging flight rates. Example:
            ' 90/100 and 40/50 give 130/150 = 86.67%, not 85%.
            missionBest.FixedRatePercent = (missionBest.FixedEvents / missionBest.TotalEvents) * 100
        End If
        Return missionBest
    End Function

    ''' <summary>
    ''' The optimisation passes themselves, shared by single files and each mission flight.
    ''' </summary>
    Private Function RunOptimisationPasses() As ConfigResult
        Console.WriteLine("======================================")
        Console.WriteLine("PPK Optimisation Starting")
        Console.WriteLine(String.Format("Target Fixed Rate: {0}%", _preferences.TargetFixedRate))
        Console.WriteLine(String.Format("Process pool: up to {0} concurrent runs", ProcessPool.MaxConcurrentProcesses))
        Console.WriteLine("======================================")
        Console.WriteLine()

        ' Every stage below refines the running best and keeps it when no
        ' candidate beats it.
        ValidateEphemerisCoverage() ' Informative pre-flight: nav files vs observed constellations
        Console.WriteLine("Stage 1: Baseline Run (user settings + previous best)")
        Console.WriteLine("-----------------------------------------------------")
        _bestConfig = RunOpeningWave() ' One run: user settings merged with the previous-best warm start
        DisplayResults(_bestConfig)

        ' Stages 2 to 6 need multipass enabled, an unmet target and a successful baseline. Each
        ' later stage is skipped as soon as the running best meets the target.
        If _preferences.EnableMultipassProcessing AndAlso Not TargetMet() AndAlso _bestConfig IsNot Nothing AndAlso _bestConfig.Success Then
            Console.WriteLine()
            Console.WriteLine("Stage 2: Direction & Signal Selection")
            Console.WriteLine("--------------------------------------")
            ' One wave covering processing direction, frequency configuration and
            ' broadcast GPS L2C (L2X) availability
            _bestConfig = RunDirectionAndSignalWave()

            If Not TargetMet() Then
                Console.WriteLine()
                Console.WriteLine("Stage 3: Elevation Mask Grid")
                Console.WriteLine("----------------------------")
                _bestConfig = RunElevationGridWave()
            End If

            If Not TargetMet() Then
                Console.WriteLine()
                Console.WriteLine("Stage 4: Refinement & Direction Re-validation")
                Console.WriteLine("---------------------------------------------")
                _bestConfig = RunRefineAndRevalidateWave()
            End If

            If Not TargetMet() Then
                Console.WriteLine()
                Console.WriteLine("Stage 5: SNR Mask Adjustment (gated)")
                Console.WriteLine("------------------------------------")
                _bestConfig = RunSnrMaskWave()
            End If

            If Not TargetMet() Then
                Console.WriteLine()
                Console.WriteLine("Stage 6: Navigation File Evaluation")
                Console.WriteLine("-----------------------------------")
                _bestConfig = EvaluateEphemerisQuality() ' Navigation file set decision
            End If

            Console.WriteLine()
            Console.WriteLine("======================================")
            Console.WriteLine("Optimisation Complete")
            Console.WriteLine(String.Format("Best Fixed Rate Achieved: {0:F2}%", _bestConfig.FixedRatePercent))
            Console.WriteLine(String.Format("Best Configuration: {0}", _bestConfig.Description))
            Console.WriteLine("======================================")
        ElseIf TargetMet() Then
            Console.WriteLine(String.Format("Target achieved! Fixed rate: {0:F2}%", _bestConfig.FixedRatePercent))
        End If

        ' Annotation comes before the report so that the winning config holds the pass and nav
        ' files a later warm start reads back.
        AnnotateWinningConfig()
        WriteOptimisationReport() ' Log best results in any case
        Return _bestConfig
    End Function
    ''' <summary>
    ''' True once the best config clears the preferences' target fixed rate
    ''' </summary>
    Private Function TargetMet() As Boolean
        Return _bestConfig IsNot Nothing AndAlso _bestConfig.FixedRatePercent >= _preferences.TargetFixedRate
    End Function
    ''' <summary>
    ''' Stage 1: Baseline Run.
    ''' The user-configured settings, with the previous best configuration run
    ''' once alongside when multipass processing is enabled.
    ''' </summary>
    Private Function RunOpeningWave() As ConfigResult
        ' Constellation bitmask: GPS 1, GLONASS 4, Galileo 8, QZSS 16, BeiDou 32. Example: GPS
        ' plus Galileo gives 9.
        Dim navsysInt As Integer = 0
        If _preferences.GpsEnabled Then navsysInt += &H1
        If _preferences.GlonassEnabled Then navsysInt += &H4
        If _preferences.GalileoEnabled Then navsysInt += &H8
        If _preferences.QzssEnabled Then navsysInt += &H10
        If _preferences.BeiDouEnabled Then navsysInt += &H20

        ' The user-configured settings
        Dim baselineParams As New Dictionary(Of String, String) From {
            {"pos1-soltype", _preferences.FilterType.ToLower()},
            {"pos1-elmask", CStr(_preferences.ElevationMask)},
            {"pos1-navsys", CStr(navsysInt)},
            {"pos1-snrmask_L1", _preferences.SnrMaskL1},
            {"pos1-snrmask_L2", _preferences.SnrMaskL2}}

        Dim baseline As PPKOptimiser.WaveCandidate = New WaveCandidate With {
            .Description = "Baseline", .Params = baselineParams,
            .BaseConfigOverride = If(Not String.IsNullOrEmpty(DefaultConfigFile) AndAlso IO.File.Exists(DefaultConfigFile), DefaultConfigFile, _baseConfigFile)}
        Dim waveCandidates As New List(Of PPKOptimiser.WaveCandidate) From {baseline}
        If _preferences.EnableMultipassProcessing Then
            ' The previous run's best configuration, run once alongside the
            ' baseline with the navigation files it was annotated with
            Dim warmFile = If(Not String.IsNullOrEmpty(WarmStartConfigFile) AndAlso IO.File.Exists(WarmStartConfigFile), WarmStartConfigFile, _baseConfigFile)
            If IO.File.Exists(warmFile) Then
                waveCandidates.Add(New WaveCandidate With {
                    .Description = "Baseline (previous best)",
                    .Params = New Dictionary(Of String, String) From {{"pos1-navsys", CStr(navsysInt)}},
                    .BaseConfigOverride = warmFile,
                    .NavFiles = ParseAnnotatedNavFiles(warmFile)})
            End If
        End If
        Dim waveRun = RunWave(_baseConfigFile, waveCandidates)

        Dim best As ConfigResult = SelectBest(Nothing, waveRun)
        ' When nothing succeeded, the first result is kept anyway. It may be a failure, or Nothing
        ' for a stopped pass, and the Success check below then skips stages 2 to 6.
        If best Is Nothing AndAlso waveRun.Any Then best = waveRun.First().Item2
        ' The baseline's nav-file set becomes the optimisation's working set
        If best IsNot Nothing AndAlso best.NavFiles IsNot Nothing Then NavigationFiles = best.NavFiles
        Return best
    End Function
    ''' <summary>
    ''' Reads the '# wellarel-nav-file:' annotation lines an earlier run left in its
    ''' config file, if the files still exist.
    ''' </summary>
    Private Shared Function ParseAnnotatedNavFiles(configFile As String) As String()
        Try
            Dim navFiles = IO.File.ReadAllLines(configFile).
                Select(Function(l) l.TrimStart()).
                Where(Function(l) l.StartsWith("# wellarel-nav-file:")).
                Select(Function(l) l.Substring("# wellarel-nav-file:".Length).Trim()).
                Where(Function(f) f.Length > 0).ToArray()
            ' The annotated set is used only if every listed file still exists; one missing file
            ' discards the whole set.
            If navFiles.Length > 0 AndAlso navFiles.All(AddressOf IO.File.Exists) Then
                Return navFiles
            End If
        Catch ex As Exception
            ' Warm start is an optimisation, not a requirement
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Registers the candidate's configuration file and returns the pass number and
    ''' path it is written to (the base file's lines with the tuned keys replaced,
    ''' or appended when missing).  When the exact configuration and nav-file set
    ''' has already been registered, nothing is returned instead, so redundant runs
    ''' never happen.  Pass numbers stay unique and sequential.
    ''' </summary>
    Private Function TryRegisterRun(baseConfigFile As String, params As Dictionary(Of String, String), navFiles As String()) As (PassNumber As Integer, ConfigPath As String)?
        Dim lines As List(Of String) = BuildConfigLines(baseConfigFile, params)
        ' A candidate without its own nav files runs with the current working set, so the
        ' signature uses that set too. A candidate matching an earlier run in effect is therefore
        ' recognised as identical.
        Dim navSet = If(navFiles, If(NavigationFiles, New String() {}))
        ' Nav paths are made absolute, upper-cased and sorted ordinally, so the order and letter
        ' case of the files do not make two otherwise identical runs differ.
        Dim signature = String.Join(vbLf, lines) & "|" & String.Join(";",
            navSet.Select(Function(f) IO.Path.GetFullPath(f).ToUpperInvariant()).OrderBy(Function(f) f, StringComparer.Ordinal))

        Dim passNumber As Integer
        ' The lookup, the counter increment and the registration happen under one lock, so two
        ' concurrent registrations can never share a pass number or both miss a duplicate. The
        ' counter belongs to each optimiser, so every flight numbers its passes from 1.
        SyncLock _resultsLock
            Dim knownPass As Integer
            If _configSignatures.TryGetValue(signature, knownPass) Then
                Console.WriteLine(String.Format("Candidate is identical to pass {0} - skipped", knownPass))
                Return Nothing
            End If
            _passCounter += 1
            passNumber = _passCounter
            _configSignatures(signature) = passNumber
        End SyncLock

        ' The file is written outside the lock; the random part of the file name keeps concurrent
        ' writers apart.
        Return (passNumber, WriteConfigFile(lines, passNumber))
    End Function
    ''' <summary>
    ''' Runs every candidate of a wave of a flight's optimisation: candidates not
    ''' already known as identical to an earlier registered run (see
    ''' <see cref="TryRegisterRun"/>) are launched as one batch against the shared
    ''' process pool.  Results come back in registration order as pairs of
    ''' candidate and result.
    ''' </summary>
    Private Function RunWave(baseConfigFile As String, candidates As IEnumerable(Of WaveCandidate)) As List(Of (Candidate As WaveCandidate, Result As ConfigResult))
        Dim registered As New List(Of (Candidate As WaveCandidate, PassNumber As Integer, ConfigPath As String))
        For Each candidate In candidates
            Dim run = TryRegisterRun(If(candidate.BaseConfigOverride, baseConfigFile), candidate.Params, candidate.NavFiles)
            If run IsNot Nothing Then
                registered.Add((candidate, run.Value.PassNumber, run.Value.ConfigPath))
            End If
        Next
        ' The reported total excludes skipped duplicates, and nothing is raised for an empty wave.
        If registered.Count > 0 Then RaiseEvent WaveStarted(registered.Count)

        ' A VB array bound is the upper index, so the sizing gives exactly one slot per registered
        ' run. It gives one unused slot when nothing was registered, which the empty range below
        ' never reads.
        Dim waveResults(Math.Max(0, registered.Count - 1)) As ConfigResult
        Dim tasks As New List(Of Task)
        For i As Integer = 0 To registered.Count - 1
            ' A per-iteration copy, so each task writes only its own result slot.
            Dim index As Integer = i
            Dim item = registered(index)
            ' LongRunning gives each run its own thread, because each one blocks for the whole
            ' external process; actual concurrency is limited by ProcessPool.
            tasks.Add(Task.Factory.StartNew(Sub()
                                                waveResults(index) = RunPass(item.PassNumber, item.Candidate.Description, item.ConfigPath, item.Candidate.NavFiles)
                                            End Sub, TaskCreationOptions.LongRunning))
        Next
        Try
            Task.WaitAll(tasks.ToArray())
        Catch ex As AggregateException
            ' A cancelled wave surfaces as OperationCanceledException, whatever each task threw.
            ' Otherwise only the first task's exception is rethrown.
            If _cancellationRequested Then
                Throw New OperationCanceledException("Optimisation was cancelled")
            End If
            Throw ex.InnerExceptions.First()
        End Try

        ' Results follow registration order. Duplicates are absent, and stopped passes give a
        ' Nothing result.
        Return Enumerable.Range(0, registered.Count).Select(Function(n) (Candidate:=registered(n).Candidate, Result:=waveResults(n))).ToList()
    End Function
    ''' <summary>
    ''' A wave result improves on the incumbent when it has the larger fixed-epoch
    ''' count and, at equal fixed counts, the smaller 'other' count; the mean event
    ''' standard deviation is tie-breaking only (after fixed and other), within a
    ''' 0.1 mm margin.
    ''' </summary>
    Private Shared Function IsBetterThan(candidate As ConfigResult, incumbent As ConfigResult) As Boolean
        ' A failed or stopped run never wins. With no incumbent, any successful run wins.
        If candidate Is Nothing OrElse Not candidate.Success Then Return False
        If incumbent Is Nothing Then Return True
        ' The fixed count outranks everything. At equal fixed counts, fewer 'other' events wins,
        ' so float events do not enter the ranking.
        If candidate.FixedEvents <> incumbent.FixedEvents Then Return candidate.FixedEvents > incumbent.FixedEvents
        If candidate.OtherEvents <> incumbent.OtherEvents Then Return candidate.OtherEvents < incumbent.OtherEvents
        ' The standard deviation only breaks ties, with a 0.0001 m margin. Example: 0.01995
        ' against an incumbent of 0.0200 is not better, because it must be below 0.0199. When both
        ' are Double.MaxValue (no event had surrounding epochs), neither beats the other, since
        ' MaxValue - 0.0001 rounds back to MaxValue.
        Return candidate.MeanEventSd < incumbent.MeanEventSd - 0.0001
    End Function
    ''' <summary>
    ''' Compare wave results against the running best, discarding every run that
    ''' did not improve on the incumbent
    ''' </summary>
    Private Function SelectBest(current As ConfigResult, results As IEnumerable(Of (Candidate As WaveCandidate, Result As ConfigResult))) As ConfigResult
        Dim best = current
        For Each item In results
            Dim result = item.Result
            If result Is Nothing Then Continue For
            ' The beaten incumbent is discarded along with its temp files. This includes the stage
            ' baseline passed in as current, so only the final winner's files survive.
            If IsBetterThan(result, best) Then
                Console.WriteLine(String.Format("Improvement! {0}: {1:F2}% > {2:F2}%",
                                                result.Description, result.FixedRatePercent, If(best Is Nothing, 0, best.FixedRatePercent)))
                If best IsNot Nothing Then DiscardResult(best)
                best = result
            Else
                Console.WriteLine(String.Format("No improvement with {0} ({1:F2}%)",
                                                result.Description, result.FixedRatePercent))
                ' Loser results keep their counts after the discard, so later comparisons against
                ' them (BestImprovingCandidate) and the report still work.
                DiscardResult(result)
            End If
        Next
        Return best
    End Function
    ''' <summary>
    ''' Drop an outscored run: its in-memory results are discarded and, for a
    ''' successful run, its temp files removed.
    ''' </summary>
    Private Sub DiscardResult(result As ConfigResult)
        ' Only the epoch collection is freed; the event counts remain for the report.
        result.ProcessedEpochs = New IndexedPositionCollection
        ' Only successful runs have their files deleted; a failed run's config and output stay on
        ' disk.
        If result.Success Then
            DeleteTempFiles(result.ConfigFile)
        End If
    End Sub

    Private Shared Function SoltypeDescription(mode As String) As String
        Select Case mode
            Case "combined" : Return "Combined"
            Case "forward" : Return "Forward Only"
            Case "backward" : Return "Backward Only"
            Case "combined-nophasereset" : Return "Combined (no phase reset)"
            Case Else : Return mode
        End Select
    End Function
    ''' <summary>
    ''' Stage 2: Direction &amp; Signal Selection - a single wave.
    ''' One run per remaining processing-direction candidate, per frequency
    ''' configuration candidate, and for the broadcast GPS L2C (L2X) signal
    ''' candidate when the data calls for it.  When both a direction and a
    ''' frequency configuration win against the baseline, the best of each are
    ''' combined in one further run.
    ''' </summary>
    Private Function RunDirectionAndSignalWave() As ConfigResult
        Dim baseline = _bestConfig
        Dim baseSoltype = GetConfigValue(baseline.ConfigFile, "pos1-soltype").ToLower()
        Dim baseFreq = GetConfigValue(baseline.ConfigFile, "pos1-frequency").ToLower()

        ' Processing direction candidates: all remaining options
        Dim directionCandidates As New List(Of WaveCandidate)
        ' An unreadable soltype is an empty string, so all three directions run.
        For Each mode In {"combined", "forward", "backward"}
            If mode <> baseSoltype Then
                directionCandidates.Add(New WaveCandidate With {
                    .Description = SoltypeDescription(mode), .Params = New Dictionary(Of String, String) From {{"pos1-soltype", mode}}})
            End If
        Next

        ' Frequency configuration candidates
        Dim frequencyCandidates As New List(Of WaveCandidate)
        For Each freq In {"l1+l2", "l1+l2+l5", "l1+l2+l5+l6"}
            If freq <> baseFreq Then
                frequencyCandidates.Add(New WaveCandidate With {
                    .Description = String.Format("Frequencies {0}", freq), .Params = New Dictionary(Of String, String) From {{"pos1-frequency", freq}}})
            End If
        Next

        ' GPS L2C signal candidate: a receiver observation option for data
        ' logged on the L2C signal (L2X), surfaced only when rover and base
        ' observations call for it.
        Dim signalCandidates As New List(Of WaveCandidate)
        If _preferences.GpsEnabled Then
            Dim rnx As New Rinex()
            Dim rvrGObs = GpsObservationCodes(rnx, RoverObsFile)
            Dim bseGObs = GpsObservationCodes(rnx, BaseObsFile)
            If Rinex.ShouldPreferGpsL2X(rvrGObs, bseGObs,
                                        rnx.HasGpsL2XPhaseShift(RoverObsFile),
                                        rnx.HasGpsL2XPhaseShift(BaseObsFile)) Then
                Console.WriteLine("Rover and base observe GPS L2C (L2X) with undeclared phase alignment - adding -GL2X candidate")
                signalCandidates.Add(New WaveCandidate With {
                    .Description = "GPS L2C signal (-GL2X)",
                    .Params = New Dictionary(Of String, String) From {
                        {"misc-rnxopt1", AppendReceiverOption(GetConfigValue(baseline.ConfigFile, "misc-rnxopt1"), "-GL2X")},
                        {"misc-rnxopt2", AppendReceiverOption(GetConfigValue(baseline.ConfigFile, "misc-rnxopt2"), "-GL2X")}}})
            End If
        End If

        Dim waveRun = RunWave(baseline.ConfigFile, directionCandidates.Concat(frequencyCandidates).Concat(signalCandidates))
        Dim best As ConfigResult = SelectBest(baseline, waveRun)

        ' Interaction check bounded to one run: compose the best winning direction
        ' with the best winning frequency configuration and validate the pairing.
        Dim bestDirection = BestImprovingCandidate(waveRun, directionCandidates, baseline)
        Dim bestFrequency = BestImprovingCandidate(waveRun, frequencyCandidates, baseline)
        ' At most one extra run, and none once the target is reached.
        If bestDirection IsNot Nothing AndAlso bestFrequency IsNot Nothing AndAlso Not _targetReached Then ' Once the target is reached, no extra runs
            Dim combinedParams As New Dictionary(Of String, String)
            For Each kv In bestDirection.Params
                combinedParams(kv.Key) = kv.Value
            Next
            For Each kv In bestFrequency.Params
                combinedParams(kv.Key) = kv.Value
            Next
            Dim combined As New WaveCandidate With {
                .Description = String.Format("{0} + {1}", bestDirection.Description, bestFrequency.Description),
                .Params = combinedParams
            }
            ' The combination runs on the current best config, so the winner's own setting is
            ' already present and the combined parameters overwrite both keys.
            best = SelectBest(best, RunWave(best.ConfigFile, {combined}))
        End If

        Return best
    End Function
    ''' <summary>
    ''' The best wave candidate of a ladder subset which improves on the baseline
    ''' (Nothing when none does)
    ''' </summary>
    Private Shared Function BestImprovingCandidate(results As List(Of (Candidate As WaveCandidate, Result As ConfigResult)),
                                                   subset As List(Of WaveCandidate), baseline As ConfigResult) As WaveCandidate
        ' The default tuple has a Nothing candidate, which both marks "none yet" and is returned
        ' when nothing improves.
        Dim best As (Candidate As WaveCandidate, Result As ConfigResult) = Nothing
        For Each item In results
            ' Contains compares candidate objects by reference, so only results produced by this
            ' subset's own candidates qualify. Candidates skipped as duplicates have no result and
            ' cannot qualify.
            If subset.Contains(item.Candidate) AndAlso IsBetterThan(item.Result, baseline) Then
                If best.Candidate Is Nothing OrElse IsBetterThan(item.Result, best.Result) Then best = item
            End If
        Next
        Return best.Candidate
    End Function

    ''' <summary>
    ''' Stage 3: Elevation Mask Grid.
    ''' The 5-40° grid (the current mask excluded) in a single wave, giving a
    ''' coarse view before the local refinement of Stage 4.
    ''' </summary>
    Private Function RunElevationGridWave() As ConfigResult
        Dim baseline = _bestConfig
        Dim baseEmask As Double
        ' An unreadable mask is treated as 15, so 15 is left out of the grid.
        If Not Double.TryParse(GetConfigValue(baseline.ConfigFile, "pos1-elmask"), baseEmask) Then baseEmask = 15
        Dim candidates = {5, 10, 15, 20, 25, 30, 35, 40}.
            Where(Function(el) Math.Abs(el - baseEmask) > 0.01).
            Select(Function(el) New WaveCandidate With {
                .Description = String.Format("ElMask {0}°", el),
                .Params = New Dictionary(Of String, String) From {{"pos1-elmask", el.ToString()}}}).ToList()
        Return SelectBest(baseline, RunWave(baseline.ConfigFile, candidates))
    End Function
    ''' <summary>
    ''' Stage 4: Refinement &amp; Direction Re-validation - one wave.
    ''' Current elevation mask ±2 (within 5-45°) together with every remaining
    ''' processing direction at the current best elevation mask, since a direction
    ''' gain found earlier may not hold at the new elevation mask.
    ''' </summary>
    Private Function RunRefineAndRevalidateWave() As ConfigResult
        Dim baseline = _bestConfig
        Dim candidates As New List(Of WaveCandidate)
        Dim baseEmask As Double
        If Double.TryParse(GetConfigValue(baseline.ConfigFile, "pos1-elmask"), baseEmask) Then
            For Each el In {baseEmask - 2, baseEmask + 2}
                ' Refinement may go past the grid's 40, up to 45. Example: a current mask of 5
                ' yields only 7.
                If el >= 5 AndAlso el <= 45 Then
                    candidates.Add(New WaveCandidate With {
                        .Description = String.Format("ElMask Refine {0}°", el),
                        .Params = New Dictionary(Of String, String) From {{"pos1-elmask", el.ToString()}}})
                End If
            Next
        End If
        Dim currentSoltype = GetConfigValue(baseline.ConfigFile, "pos1-soltype").ToLower()
        ' This list adds combined-nophasereset, which stage 2 does not try.
        For Each mode In {"forward", "backward", "combined", "combined-nophasereset"}
            If mode <> currentSoltype Then
                candidates.Add(New WaveCandidate With {
                    .Description = String.Format("Re-validate {0}", SoltypeDescription(mode)),
                    .Params = New Dictionary(Of String, String) From {{"pos1-soltype", mode}}})
            End If
        Next
        Return SelectBest(baseline, RunWave(baseline.ConfigFile, candidates))
    End Function

    ''' <summary>
    ''' Stage 5: SNR Mask Adjustment - one wave, gated on observation availability.
    ''' For each band (L1, L2, L5) the configured masks are raised by 5, 10 and
    ''' 15 dBHz (capped at 45); candidates that can have no effect on the observed
    ''' data (see <see cref="SnrMaskCanHaveEffect"/>) are skipped.  The best
    ''' improving candidates of two or more bands are then combined in one
    ''' further run.
    ''' </summary>
    Private Function RunSnrMaskWave() As ConfigResult
        Dim baseline = _bestConfig
        EnsureSnrScans()
        Dim candidates As New List(Of WaveCandidate)
        Dim probesBySlot As New Dictionary(Of String, List(Of WaveCandidate))
        ' The third element is the band slot number used by the SNR scans: 1 for L1, 2 for L2, 3
        ' for L5.
        For Each slot In {("pos1-snrmask_L1", "L1", 1), ("pos1-snrmask_L2", "L2", 2), ("pos1-snrmask_L5", "L5", 3)}
            Dim key As String = slot.Item1
            Dim band As String = slot.Item2
            Dim slotNumber As Integer = slot.Item3
            Dim masks As List(Of Integer) = ParseSNRMask(GetConfigValue(baseline.ConfigFile, key))
            Dim probesForSlot As New List(Of WaveCandidate)
            For threshold As Integer = 5 To 15 Step 5
                ' Every entry, including zero padding, is raised and capped at 45. Example:
                ' 35,40,0,... with +10 gives 45,45,10,.... The gate below sees only the highest
                ' value.
                Dim newMasks() As Integer = masks.Select(Function(v) Math.Min(45, v + threshold)).ToArray()
                Dim reason As String = Nothing
                If Not SnrMaskCanHaveEffect(slotNumber, newMasks.Max(), reason) Then
                    Console.WriteLine(String.Format("SNR {0} +{1} dBHz: skipped - {2}", band, threshold, reason))
                    Continue For
                End If
                probesForSlot.Add(New WaveCandidate With {
                    .Description = String.Format("SNR {0} +{1} dBHz ({2}...)", band, threshold, newMasks(0)),
                    .Params = New Dictionary(Of String, String) From {{key, String.Join(",", newMasks)}}})
            Next
            candidates.AddRange(probesForSlot)
            ' Probes are kept per band, so the combination step picks at most one probe per band.
            probesBySlot(band) = probesForSlot
        Next
        ' With every probe gated out, no wave runs and the incumbent stands unchanged.
        If candidates.Count = 0 Then
            Console.WriteLine("Every SNR mask candidate is provably ineffective on this data - stage skipped")
            Return baseline
        End If

        Dim waveRun = RunWave(baseline.ConfigFile, candidates)
        Dim best As ConfigResult = SelectBest(baseline, waveRun)

        ' Combined run across the bands which won against the baseline, bounded
        ' to a single run
        Dim improvingProbes As List(Of WaveCandidate) = probesBySlot.Select(Function(kv) BestImprovingCandidate(waveRun, kv.Value, baseline)).
            Where(Function(c) c IsNot Nothing).ToList()
        ' A combination needs winners on two or more bands and costs exactly one extra run. It is
        ' dropped once the target is reached, because such a run would only be stopped.
        If improvingProbes.Count >= 2 AndAlso Not _targetReached Then ' Once the target is reached, no extra runs
            Dim combinedParams As New Dictionary(Of String, String)
            For Each probe In improvingProbes
                For Each kv In probe.Params
                    combinedParams(kv.Key) = kv.Value
                Next
            Next
            Dim combined As New WaveCandidate With {
                .Description = String.Format("SNR combined ({0})", String.Join(" + ", improvingProbes.Select(Function(c) c.Description))),
                .Params = combinedParams
            }
            ' The combination is built on the current best config; each band's key takes its
            ' winning probe's value.
            best = SelectBest(best, RunWave(best.ConfigFile, {combined}))
        End If

        Return best
    End Function
    ''' <summary>
    ''' Scans the rover and base observation files for SNR availability, once per
    ''' optimiser
    ''' </summary>
    Private Sub EnsureSnrScans()
        If _snrScansLoaded Then Return
        ' The flag is set before scanning, so a scan that throws is not retried on later calls.
        _snrScansLoaded = True
        Try
            _roverSnrScan = RinexQuickScan.ScanObservationSnr(RoverObsFile)
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Rover SNR scan failed - SNR mask gating disabled")
        End Try
        Try
            If Not String.IsNullOrEmpty(BaseObsFile) Then _baseSnrScan = RinexQuickScan.ScanObservationSnr(BaseObsFile)
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Base SNR scan failed - SNR mask gating disabled")
        End Try
    End Sub
    ''' <summary>
    ''' Detectability gate: an SNR mask at <paramref name="maxThreshold"/> can
    ''' change the solution only when rover or base holds an observation below
    ''' it on this band.  When none does, the mask is provably ineffective on this
    ''' data and the run can be skipped.
    ''' </summary>
    Private Function SnrMaskCanHaveEffect(slot As Integer, maxThreshold As Integer, ByRef reason As String) As Boolean
        ' A highest mask of zero or less filters nothing.
        If maxThreshold <= 0 Then
            reason = "mask is zero"
            Return False
        End If
        ' No scans available: do not curtail the wave
        If _roverSnrScan Is Nothing OrElse _baseSnrScan Is Nothing Then Return True
        ' With the base SNR mask on, a band on which the base has signals but no
        ' SNR observable would lose the whole base frequency - the frequency
        ' candidates already assess that
        If GetConfigValue(_bestConfig.ConfigFile, "pos1-snrmask_b").ToLower() = "on" _
            AndAlso _baseSnrScan.SlotsWithSignals.Contains(slot) _
            AndAlso Not _baseSnrScan.SlotsWithSnrObservable.Contains(slot) Then
            reason = "base RINEX has no SNR observables on this band, so " &
                     "a mask would delete the whole base frequency " &
                     "(stage 2's frequency candidates already test that)"
            Return False
        End If
        ' A mask can only remove observations weaker than it. Example: weakest 38 dBHz with a
        ' highest mask of 40 runs the probe; weakest 42 skips it. Double.MaxValue marks a band
        ' with no SNR data.
        Dim weakest = Math.Min(_roverSnrScan.MinSnrForSlot(slot), _baseSnrScan.MinSnrForSlot(slot))
        If weakest >= maxThreshold Then
            reason = String.Format("no observation below {0} dBHz on this band", maxThreshold) &
                     If(weakest = Double.MaxValue, " (no SNR data at all)", String.Format(" (weakest seen: {0:F0} dBHz)", weakest))
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Cross-references the constellations the rover observation holds against
    ''' those the navigation-file set provides, and warns about enabled observed
    ''' constellations carried by no ephemerides - visible in the report and the
    ''' log before any rnx2rtkp run.
    ''' </summary>
    Private Sub ValidateEphemerisCoverage()
        Try
            If NavigationFiles Is Nothing OrElse NavigationFiles.Length = 0 Then Return
            ' Observed constellations, rover only
            Dim rnx As New Rinex
            Dim observed = rnx.GetObservationCodes(RoverObsFile)
            If observed Is Nothing OrElse observed.Count = 0 Then Return
            Dim enabledFor = New Dictionary(Of String, Boolean) From {
                {"G", _preferences.GpsEnabled}, {"R", _preferences.GlonassEnabled},
                {"E", _preferences.GalileoEnabled}, {"C", _preferences.BeiDouEnabled},
                {"J", _preferences.QzssEnabled}}
            Dim gnssName = New Dictionary(Of String, String) From {
                {"G", "GPS"}, {"R", "GLONASS"}, {"E", "Galileo"}, {"C", "BeiDou"}, {"J", "QZSS"}}
            ' Constellations carried by the current navigation file set
            Dim navGnss As New HashSet(Of Char)
            For Each navFile In NavigationFiles
                If IO.File.Exists(navFile) Then
                    navGnss.UnionWith(RinexQuickScan.ScanNavigationConstellations(navFile))
                End If
            Next
            For Each gnss In observed.Keys
                Dim enabled As Boolean
                If enabledFor.TryGetValue(gnss, enabled) AndAlso enabled AndAlso Not navGnss.Contains(gnss(0)) Then
                    Dim warning As String = String.Format("{0} has observations but no ephemerides in the navigation file set - ", gnssName(gnss)) &
                        "its satellites cannot contribute to the solution. Check the base station nav files and the broadcast ephemeris download."
                    EphemerisWarnings.Add(warning)
                    Logging.Logger.Warn(warning)
                    Console.WriteLine(String.Format("WARNING: {0}", warning))
                End If
            Next
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Ephemeris coverage check failed")
        End Try
    End Sub
    ''' <summary>
    ''' Stamps the winning config file with its producing pass ('# wellarel-optimiser:')
    ''' and the navigation files behind its result ('# wellarel-nav-file:'), which a
    ''' later warm start reads back.  Comments only, so the config file parses
    ''' identically.
    ''' </summary>
    Private Sub AnnotateWinningConfig()
        Try
            If _bestConfig Is Nothing OrElse String.IsNullOrEmpty(_bestConfig.ConfigFile) OrElse Not IO.File.Exists(_bestConfig.ConfigFile) Then Return
            Dim lines As New List(Of String) From {
                String.Format("# wellarel-optimiser: pass {0}, fixed rate {1:F2}%", _bestConfig.PassNumber, _bestConfig.FixedRatePercent)}
            ' The winner's own nav files are recorded, or the working set when it ran with the
            ' inherited set.
            For Each navFile In If(_bestConfig.NavFiles, If(NavigationFiles, New String() {}))
                lines.Add(String.Format("# wellarel-nav-file: {0}", navFile))
            Next
            IO.File.AppendAllLines(_bestConfig.ConfigFile, lines)
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Failed annotating the winning config")
        End Try
    End Sub
    ''' <summary>
    ''' Writes optimisation_report.txt when report generation is enabled in the
    ''' settings, and always logs the pass table - a record of which iterations
    ''' ran exists independent of the preference.
    ''' </summary>
    Private Sub WriteOptimisationReport()
        Try
            Dim flightTag As String = If(String.IsNullOrEmpty(ReportSuffix), "", String.Format(" [{0}]", ReportSuffix))
            ' The pass table is logged even when report generation is disabled.
            For Each result In _allResults.OrderBy(Function(r) r.PassNumber)
                Dim marker As String = If(_bestConfig IsNot Nothing AndAlso result.PassNumber = _bestConfig.PassNumber, " WINNER", If(Not result.Success, " failed", ""))
                Logging.Logger.Info(String.Format("optimiser{0} pass {1}: {2} = {3:F2}% ({4}/{5}) in {6:F0}s{7}", flightTag, result.PassNumber, result.Description, result.FixedRatePercent, result.FixedEvents, result.TotalEvents, result.ElapsedSeconds, marker))
            Next
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Failed logging the optimisation pass table")
        End Try
        If _preferences.EnableOptimisationReport Then
            Try
                Dim suffix = If(String.IsNullOrEmpty(ReportSuffix), "", "_" & String.Join("_", ReportSuffix.Split(IO.Path.GetInvalidFileNameChars())))
                GenerateReport(IO.Path.Combine(IO.Path.GetDirectoryName(_baseConfigFile), String.Format("optimisation_report{0}.txt", suffix)))
            Catch ex As Exception
                Logging.Logger.Warn(ex, "Failed writing the optimisation report")
            End Try
        End If
    End Sub

    Private Shared Function GpsObservationCodes(rinex As Rinex, observationFile As String) As List(Of String)
        Dim codes As List(Of String) = Nothing
        Dim observationCodes = rinex.GetObservationCodes(observationFile)
        If observationCodes IsNot Nothing AndAlso observationCodes.TryGetValue("G", codes) Then Return codes
        Return New List(Of String)()
    End Function

    Private Shared Function AppendReceiverOption(existing As String, receiverOption As String) As String
        If String.IsNullOrWhiteSpace(existing) Then Return receiverOption
        ' A substring check, so an option already present is never added twice.
        If existing.Contains(receiverOption) Then Return existing
        Return existing & " " & receiverOption
    End Function

    ''' <summary>
    ''' Stage 6: Navigation File Evaluation.
    ''' Re-runs the best configuration with alternative navigation-file sets: the
    ''' merged set of the available files (the current set plus nav.nav and the
    ''' base station's .nav, drone nav files and the rover's .nav excluded),
    ''' nav.nav alone, and the rover's own .nav file alone.  The working set
    ''' follows the winner.
    ''' </summary>
    Private Function EvaluateEphemerisQuality() As ConfigResult
        Dim baseline = _bestConfig
        ' Without any navigation files there is nothing to compare, and the incumbent stands.
        If NavigationFiles Is Nothing OrElse NavigationFiles.Length <= 0 Then Return baseline

        ' The rover observation file's own .nav, held apart from the merged set.
        Dim precise As String = IO.Path.ChangeExtension(RoverObsFile, ".nav")

        ' nav.nav from the current set, else from the output directory, else
        ' beside the first navigation file
        Dim preciseNavFile As String = NavigationFiles.FirstOrDefault(
            Function(f) IO.Path.GetFileName(f).Equals("nav.nav", StringComparison.OrdinalIgnoreCase))
        If preciseNavFile Is Nothing AndAlso IO.File.Exists(IO.Path.Combine(_outputDirectory, "nav.nav")) Then
            preciseNavFile = IO.Path.Combine(_outputDirectory, "nav.nav")
        End If
        If preciseNavFile Is Nothing Then
            ' A path is always produced, even if no such file exists; the existence filters below
            ' drop it then. First() is safe because an empty set has already returned.
            preciseNavFile = IO.Path.Combine(IO.Path.GetDirectoryName(NavigationFiles.First()), "nav.nav")
        End If

        Dim baseObsNav As String = If(String.IsNullOrEmpty(BaseObsFile), Nothing, IO.Path.ChangeExtension(BaseObsFile, ".nav"))

        ' Merged set: existing files, without the rover's .nav and drone nav
        ' files, one entry per full path
        Dim navCandidates = NavigationFiles.Concat({preciseNavFile, baseObsNav}).
            Where(Function(f) Not String.IsNullOrEmpty(f) AndAlso IO.File.Exists(f) AndAlso Not SamePath(f, precise) AndAlso Not Rinex.IsDroneNavFile(f)).
            GroupBy(Function(f) IO.Path.GetFullPath(f), StringComparer.OrdinalIgnoreCase).
            Select(Function(g) g.First()).ToArray()

        Dim fileSets As New List(Of (Description As String, Files As String()))
        ' A set equal to the set already used, even in another order, registers as a duplicate and
        ' is not run.
        If navCandidates.Length > 0 Then fileSets.Add(("Evaluating merged nav files (" & navCandidates.Length & ")", navCandidates))
        If IO.File.Exists(preciseNavFile) Then fileSets.Add(("Evaluating nav.nav", {preciseNavFile}))
        If IO.File.Exists(precise) Then fileSets.Add((String.Format("Evaluating {0}", IO.Path.GetFileName(precise)), {precise}))

        Dim candidates As List(Of WaveCandidate) = fileSets.Select(Function(c) New WaveCandidate With {.Description = c.Description, .Params = New Dictionary(Of String, String), .NavFiles = c.Files}).ToList()
        Dim best = SelectBest(baseline, RunWave(baseline.ConfigFile, candidates))
        ' The working set follows whichever result wins, the baseline included.
        If best.NavFiles IsNot Nothing Then NavigationFiles = best.NavFiles
        Return best
    End Function

    Private Shared Function SameFileSet(a As String(), b As String()) As Boolean
        If a.Length <> b.Length Then Return False
        Return a.Select(Function(f) IO.Path.GetFullPath(f)).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).
            SequenceEqual(b.Select(Function(f) IO.Path.GetFullPath(f)).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase),
                          StringComparer.OrdinalIgnoreCase)
    End Function

    Private Shared Function SamePath(a As String, b As String) As Boolean
        Return String.Equals(IO.Path.GetFullPath(a), IO.Path.GetFullPath(b), StringComparison.OrdinalIgnoreCase)
    End Function

#End Region
    ''' <summary>
    ''' Execute a single rnx2rtkp run
    ''' </summary>
    ''' <param name="passNumber"></param>
    ''' <param name="description"></param>
    ''' <param name="configFile"></param>
    ''' <param name="navFiles">Nav file set for this run; defaults to the inherited set.</param>
    ''' <returns></returns>
    Private Function RunPass(passNumber As Integer, description As String, configFile As String, navFiles As String()) As ConfigResult

        If _cancellationRequested Then
            Throw New OperationCanceledException("Optimisation was cancelled")
        End If

        If _targetReached Then
            ' A stopped pass returns Nothing, so its slot in the wave results stays empty and
            ' SelectBest skips it. The stop is recorded only in _allResults.
            Return StoppedPass(passNumber, description, configFile, navFiles, 0)
        End If
        ' The slot is acquired before the Try, so the Finally releases only a slot this pass
        ' actually holds. A refused slot yields a stopped pass instead of a run.
        If Not ProcessPool.TryAcquire(Function() _cancellationRequested,
                                      Function() _targetReached) Then
            Return StoppedPass(passNumber, description, configFile, navFiles, 0)
        End If

        Try
            RaiseEvent PassStarted(passNumber, description)

            Dim outputFile As String = IO.Path.ChangeExtension(configFile, ".pos")
            Dim runTimer = Stopwatch.StartNew()

            ' Execute rnx2rtkp.exe
            Dim runCompleted As Boolean = ExecuteRTKLibRun(configFile, outputFile, StartTime, EndTime, navFiles, passNumber)

            ' A run killed because another pass reached the target is recorded as stopped, not as
            ' failed. On cancellation ExecuteRTKLibRun throws instead, so that path never gets
            ' here.
            If Not runCompleted AndAlso _targetReached AndAlso Not _cancellationRequested Then
                Return StoppedPass(passNumber, description, configFile, navFiles, runTimer.Elapsed.TotalSeconds)
            End If

            If Not runCompleted Then
                Logging.Logger.Error(String.Format("ERROR: RTKLib execution failed for Pass {0}", passNumber))
                Dim failure As New ConfigResult With {
                    .PassNumber = passNumber, .Description = description, .ConfigFile = configFile,
                    .OutputFile = outputFile, .ProcessedEpochs = New IndexedPositionCollection,
                    .FixedRatePercent = 0, .TotalEvents = 0, .FixedEvents = 0}
                failure.NavFiles = If(navFiles, NavigationFiles)
                failure.ElapsedSeconds = runTimer.Elapsed.TotalSeconds
                failure.Success = False
                SyncLock _resultsLock
                    _allResults.Add(failure)
                End SyncLock
                RaiseEvent PassCompleted(failure)
                Return failure
            End If

            ' Analyse results
            Dim stats As New PosFileStats
            Dim Collection As New IndexedPositionCollection
            If IO.File.Exists(outputFile) Then
                Dim processedEpochs = PosFileReader.ReadPosFile(outputFile, False)
                Collection = New IndexedPositionCollection(processedEpochs)
                Collection.Sort()
                stats = AnalysePosResults(Collection)
            End If

            Dim result As New ConfigResult With {
                .PassNumber = passNumber, .Description = description, .ConfigFile = configFile,
                .OutputFile = outputFile, .ProcessedEpochs = Collection, .FixedRatePercent = stats.FixedRatePercent,
                .TotalEvents = stats.TotalEvents, .FixedEvents = stats.FixedEvents, .FloatEvents = stats.FloatEvents,
                .OtherEvents = stats.OtherEvents, .AverageSatelliteCount = stats.AverageSatelliteCount,
                .MeanEventSd = stats.MeanEventSd}
            result.NavFiles = If(navFiles, NavigationFiles)
            result.ElapsedSeconds = runTimer.Elapsed.TotalSeconds
            result.Success = True
            SyncLock _resultsLock
                _allResults.Add(result)
            End SyncLock

            ' _targetReached is shared by every pass of this optimiser. Once set it is never
            ' cleared: running processes are killed by the poll loop and passes not yet started
            ' return stopped.
            If result.FixedRatePercent >= _preferences.TargetFixedRate AndAlso Not _targetReached Then
                _targetReached = True
                Console.WriteLine(String.Format("Target reached ({0:F2}%) - stopping this flight's remaining runs", result.FixedRatePercent))
            End If

            RaiseEvent PassCompleted(result)
            Return result
        Finally
            ProcessPool.Release()
        End Try
    End Function

    ''' <summary>
    ''' Handles a pass which became redundant because the target value was met before or during execution
    ''' </summary>
    ''' <param name="passNumber"></param>
    ''' <param name="description"></param>
    ''' <param name="configFile"></param>
    ''' <param name="navFiles">Nav file set, recorded with the skipped pass</param>
    Private Function StoppedPass(passNumber As Integer, description As String, configFile As String, navFiles As String(), elapsedSeconds As Double) As ConfigResult
        Console.WriteLine(String.Format("Pass {0} stopped - target already reached by another pass", passNumber))

        Dim stoppedResult As New ConfigResult With {
            .PassNumber = passNumber, .Description = description, .ConfigFile = configFile,
            .OutputFile = IO.Path.ChangeExtension(configFile, ".pos"), .ProcessedEpochs = New IndexedPositionCollection,
            .NavFiles = If(navFiles, NavigationFiles), .ElapsedSeconds = elapsedSeconds, .Success = False, .Stopped = True}

        SyncLock _resultsLock
            _allResults.Add(stoppedResult)
        End SyncLock

        ' A stopped pass's config and any output are deleted; only its entry in the pass table
        ' remains.
        DeleteTempFiles(configFile)
        ' Nothing is returned on purpose, so that a stopped pass can never be picked as a winner.
        Return Nothing
    End Function
    ''' <summary>
    ''' Executes a single RTKLib run with specific configuration.
    ''' </summary>
    ''' <param name="configFile">Path to config file that rnx2rtkp.exe will read to configure a single run</param>
    ''' <param name="outputFile">.POS output file for specific run</param>
    ''' <param name="navFiles">Nav file set for the run; defaults to the inherited set</param>
    ''' <returns>Success status of execution</returns>
    Private Function ExecuteRTKLibRun(configFile As String, outputFile As String, runStart As DateTime, runEnd As DateTime,
                                      Optional navFiles() As String = Nothing, Optional passNumber As Integer = -1) As Boolean
        Dim passToken As New ProgressToken

        Try
            Dim psi As New ProcessStartInfo
            psi.FileName = _rnx2rtkpExe

            ' Processing type of this run, forwarded with the progress
            Dim processingType As String = GetConfigValue(configFile, "pos1-soltype")
            ' Nav file set for this run, defaulting to the inherited set
            Dim navSet = If(navFiles, NavigationFiles)
            ' Output is decoded in the system ANSI code page of the current culture.
            Dim s = Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
            ' The base position is passed only when all three coordinates are set; otherwise the
            ' config file's base position applies.
            If BaseLatitude.HasValue AndAlso BaseLongitude.HasValue AndAlso BaseHeight.HasValue Then
                psi.Arguments = String.Format(System.Globalization.CultureInfo.InvariantCulture, "-k ""{0}"" -o ""{1}"" -ts {2:yyyy/M/d HH:mm:ss} -te {3:yyyy/M/d HH:mm:ss} ""{4}"" ""{5}"" {6} -l {7} {8} {9}", configFile, outputFile, runStart, runEnd, RoverObsFile, BaseObsFile, String.Join(" ", navSet.Select(Function(nav) """" & nav & """")), BaseLatitude, BaseLongitude, BaseHeight)
            Else
                psi.Arguments = String.Format(System.Globalization.CultureInfo.InvariantCulture, "-k ""{0}"" -o ""{1}"" -ts {2:yyyy/M/d HH:mm:ss} -te {3:yyyy/M/d HH:mm:ss} ""{4}"" ""{5}"" {6}", configFile, outputFile, runStart, runEnd, RoverObsFile, BaseObsFile, String.Join(" ", navSet.Select(Function(nav) """" & nav & """")))
            End If
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            ' Decode the output in the system ANSI code page
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            psi.RedirectStandardInput = True
            psi.StandardOutputEncoding = s
            psi.StandardErrorEncoding = s

            Logging.Logger.Info(String.Format("rnx2rtkp run: {0}", psi.Arguments))

            Using p As New Process()
                p.StartInfo = psi
                p.EnableRaisingEvents = True

                ' Hook output events for any per-line status handling
                Dim outputHandler As New DataReceivedEventHandler(Sub(sender, e)
                                                                      LogRtkLibDiagnostics(e.Data)       ' Surface diagnostic errors and warnings in the log
                                                                      OnRTKLibOutputReceived(sender, e, processingType, passToken, passNumber)
                                                                  End Sub)
                AddHandler p.OutputDataReceived, outputHandler
                AddHandler p.ErrorDataReceived, outputHandler

                p.Start()
                p.BeginOutputReadLine()
                p.BeginErrorReadLine()
                p.StandardInput.Close() ' rnx2rtkp reads an empty file name (no base in standalone mode) from stdin

                ' Poll for either cancellation request or target achieved and
                ' pre-empt the run: once the target is reached any further
                ' completion changes nothing and only holds a pool slot
                Dim killedForTarget As Boolean = False
                ' The loop checks every 100 ms for cancellation or a reached target.
                Do While Not p.HasExited
                    If _cancellationRequested Then
                        Try
                            p.Kill()
                        Catch ex As Exception
                            ' Already terminated
                        End Try
                        ' Detach our output/error event handlers before throwing to stop any pending events
                        RemoveHandler p.OutputDataReceived, outputHandler
                        RemoveHandler p.ErrorDataReceived, outputHandler
                        Throw New OperationCanceledException("Optimisation was cancelled")
                    End If
                    If _targetReached Then
                        killedForTarget = True
                        Try
                            p.Kill()
                        Catch ex As Exception
                        End Try
                        Exit Do
                    End If
                    Threading.Thread.Sleep(100)
                Loop

                p.WaitForExit() ' Ensure the process has exited
                ' Gives trailing output lines time to reach the handlers before they are detached.
                Thread.Sleep(500)
                RemoveHandler p.OutputDataReceived, outputHandler
                RemoveHandler p.ErrorDataReceived, outputHandler

                ' A run killed for target achievement carries no result
                If killedForTarget Then
                    Return False
                End If
            End Using

            ' Check if output file was created
            Return IO.File.Exists(outputFile)

        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Logging.Logger.Error(ex, "Exception running RTKLib")
            Return False
        Finally
            ' A pass that ends - whatever the reason - releases its progress
            ' ownership, so a pass still running can take over the progress
            SyncLock _progressLock
                ' Done is set under the same lock that RaiseProgressIfOwner takes. A late output
                ' line from this pass then cannot re-adopt ownership after the pass has ended.
                passToken.Done = True
                If _progressOwner Is passToken Then _progressOwner = Nothing
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Higlight errors and warnings from the voluminous diagnostics text in the log, so that they cannot be missed.
    ''' </summary>
    ''' <param name="line"></param>
    Private Shared Sub LogRtkLibDiagnostics(line As String)
        If String.IsNullOrWhiteSpace(line) Then Return
        Dim trimmed = line.Trim()
        ' The check is case-insensitive on the trimmed line.
        If trimmed.StartsWith("error", StringComparison.OrdinalIgnoreCase) OrElse trimmed.StartsWith("warning", StringComparison.OrdinalIgnoreCase) Then
            Logging.Logger.Warn(String.Format("rnx2rtkp: {0}", trimmed))
        End If
    End Sub
    ''' <summary>
    ''' Handler for any live data - passed to the GUI
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <param name="processingType"></param>
    ''' <param name="passNumber"></param>
    Private Sub OnRTKLibOutputReceived(sender As Object, e As DataReceivedEventArgs, processingType As String, ownerToken As ProgressToken, passNumber As Integer)
        ' Nothing arrives as e.Data when a stream closes; blank lines carry nothing to parse.
        If String.IsNullOrWhiteSpace(e.Data) Then Return

        ParseRTKLibOutput(e.Data, processingType, ownerToken, passNumber)
    End Sub

    ''' <summary>
    ''' Only the pass that first publishes progress takes ownership; thereafter
    ''' only that pass's RTKLib output is forwarded
    ''' </summary>
    Private Sub RaiseProgressIfOwner(ownerToken As ProgressToken, seconds As Integer, timestamp As Date, quality As String, processingType As String)
        SyncLock _progressLock
            ' Ownership goes to the first pass that publishes progress, and only while its token
            ' is not Done. A finished pass can therefore never reclaim it, and when the owner
            ' ends, the next publishing pass takes over.
            If _progressOwner Is Nothing AndAlso Not ownerToken.Done Then
                _progressOwner = ownerToken
            End If
            If _progressOwner IsNot ownerToken Then Return
        End SyncLock
        ' The event is raised outside the lock, so the handlers never run while progress ownership
        ' is locked.
        RaiseEvent ProgressUpdated(seconds, timestamp, quality, processingType)
    End Sub
    ''' <summary>
    ''' Parse line of text from RTKLib into GUI elements
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="processingType"></param>
    Private Sub ParseRTKLibOutput(text As String, processingType As String, ownerToken As ProgressToken, passNumber As Integer)
        Dim pattern As String = "^processing\s*:\s*\d{4}/\d{2}/\d{2}"
        Try
            If Not Regex.IsMatch(text, pattern) Then Return

            ' The split assumes "processing : YYYY/MM/DD hh:mm:ss Q=n". parts(0) ends with the
            ' year, parts(1) holds the month, and parts(2) holds the day, the time and the quality
            ' token separated by spaces.
            Dim parts As String() = text.Split("/"c)
            Dim utc As String() = parts(0).Split(":"c)
            Dim dtime As String() = parts(2).Split(" "c)
            Dim q As String() = dtime(2).Split("="c)
            Dim gpstime As String() = dtime(1).Split(":"c)
            ' DateTime rejects a seconds value of 60, so it is clamped to 59. Fractional seconds
            ' would make Convert.ToInt16 throw, and the line would be dropped.
            If Convert.ToInt16(gpstime(2)) = 60 Then
                gpstime(2) = "59"
            End If

            Dim _time = DateTime.Parse(String.Format("{0}/{1}/{2} {3}:{4}:{5}", utc(1), parts(1), dtime(0), gpstime(0), gpstime(1), gpstime(2)), System.Globalization.CultureInfo.InvariantCulture)
            ' The parsed value has Kind Unspecified, which ToLocalTime treats as UTC, so this
            ' variable holds local time despite its name.
            Dim timeInUTC As DateTime = _time.ToLocalTime()

            Dim quality = String.Format("Q={0}", q(1))
            If q(1).Contains("5") Then quality &= " Single"

            ' Seconds are counted from this optimiser's StartTime and can be negative or beyond
            ' the window; consumers clamp them.
            Dim seconds As Integer = CInt((_time - StartTime).TotalSeconds)

            RaiseProgressIfOwner(ownerToken, seconds, timeInUTC, quality, processingType)

            ' Report this pass's position in its processing-time window for
            ' the chart's per-pass progress curve (flight -1: a single file)
            If passNumber >= 0 Then
                Dim windowDuration = (EndTime - StartTime).TotalSeconds
                If windowDuration > 0 Then
                    Dim fraction As Double = Math.Min(1, Math.Max(0, (_time - StartTime).TotalSeconds / windowDuration))
                    Dim qCode As Integer
                    ' An unparsable quality leaves the code at 0.
                    Integer.TryParse(q(1).Trim(), qCode)
                    RaiseEvent PassProgressUpdated(-1, passNumber, fraction, qCode)
                End If
            End If
        Catch ex As Exception
            ' Ignore any parse errors
        End Try
    End Sub

    ''' <summary>
    ''' Create config file string from base config file
    ''' </summary>
    ''' <param name="baseConfigFile">Full config file to base lines on</param>
    ''' <param name="parameters"></param>
    ''' <returns></returns>
    Private Function BuildConfigLines(baseConfigFile As String, parameters As Dictionary(Of String, String)) As List(Of String)
        ' Read all lines
        Dim allLines As String() = IO.File.ReadAllLines(baseConfigFile)

        ' FIRST PASS: Strip out any old wellarel- comments
        Dim cleanLines = allLines.Where(Function(l) Not l.TrimStart().StartsWith("# wellarel-")).ToList()

        ' SECOND PASS: Replace existing parameter values (NEVER add new lines here)
        ' Preserves file order and all comments
        Dim savedParams As New HashSet(Of String)

        For i As Integer = 0 To cleanLines.Count - 1
            Dim line As String = cleanLines(i).Trim()

            For Each kvp In parameters
                Dim paramName As String = kvp.Key
                Dim paramValue As String = kvp.Value

                ' Look for existing parameter line
                If line.StartsWith(paramName & " ") OrElse line.StartsWith(paramName & "=") Then
                    ' Format with alignment: parameter name padded to 18 chars, then "=value"
                    cleanLines(i) = String.Format("{0,-18} ={1}", paramName, paramValue)
                    savedParams.Add(paramName)
                    ' At most one parameter replaces a given line; every line matching a parameter
                    ' is rewritten, not just the first.
                    Exit For
                End If
            Next
        Next

        ' THIRD STAGE: Append parameters that weren't found
        For Each kvp In parameters
            If Not savedParams.Contains(kvp.Key) Then
                ' Appended keys use the unpadded key=value form.
                cleanLines.Add($"{kvp.Key}={kvp.Value}")
            End If
        Next

        Return cleanLines
    End Function
    ''' <summary>
    ''' Save the config lines as a file, in the specified path
    ''' </summary>
    ''' <param name="configLines">List of strings</param>
    ''' <param name="pass">Pass number, for file naming purposes</param>
    ''' <returns>Config file path</returns>
    Private Function WriteConfigFile(configLines As List(Of String), pass As Integer) As String
        ' Generate unique temp config file path with Pass number (1+) and short random GUID to ensure uniqueness
        Dim configPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(_baseConfigFile),
            $"temp_config_{pass}_{System.Guid.NewGuid().ToString("N").Substring(0, 8)}.conf")

        IO.File.WriteAllLines(configPath, configLines)
        Return configPath
    End Function

    ''' <summary>
    ''' Extract the value of a specific key
    ''' </summary>
    ''' <param name="configFile"></param>
    ''' <param name="paramName"></param>
    ''' <returns></returns>
    Private Function GetConfigValue(configFile As String, paramName As String) As String
        Dim lines As String() = IO.File.ReadAllLines(configFile)
        For Each line In lines
            ' The same name-then-space-or-'=' rule as BuildConfigLines. Only the text between the
            ' first and second '=' is read, with any '#' comment removed. A missing key gives an
            ' empty string, which the callers lower-case safely.
            If line.Trim().StartsWith(paramName & " ") OrElse line.Trim().StartsWith(paramName & "=") Then
                Dim parts As String() = line.Split("="c)
                If parts.Length >= 2 Then
                    Dim value As String = parts(1).Trim()
                    ' Strip inline comments (anything after #)
                    Dim commentIndex As Integer = value.IndexOf("#"c)
                    If commentIndex >= 0 Then
                        value = value.Substring(0, commentIndex).Trim()
                    End If
                    Return value
                End If
            End If
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Parse a comma-separated SNR mask string
    ''' </summary>
    ''' <param name="snrMaskString"></param>
    ''' <returns></returns>
    Private Function ParseSNRMask(snrMaskString As String) As List(Of Integer)
        Dim masks As New List(Of Integer)
        Dim parts As String() = snrMaskString.Split(","c)
        For Each part In parts
            Dim value As Integer
            If Integer.TryParse(part.Trim(), value) Then
                masks.Add(value)
            Else
                masks.Add(0)
            End If
        Next
        ' Ensure we have at least 9 entries, padding with zeros
        While masks.Count < 9
            masks.Add(0)
        End While
        Return masks
    End Function

    Private Function MakeSafeFilename(filename As String) As String
        Dim invalid = IO.Path.GetInvalidFileNameChars()
        Dim safe As String = New String(filename.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
        Return safe.Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Deletes a run's config file and the output files it produced
    ''' </summary>
    ''' <param name="configPath"></param>
    Private Sub DeleteTempFiles(configPath As String)
        SaveDeleteFile(configPath)
        SaveDeleteFile(IO.Path.ChangeExtension(configPath, ".pos"))
        ' The events output written beside the run's output is removed as well.
        SaveDeleteFile(IO.Path.Combine(IO.Path.GetDirectoryName(configPath), $"{IO.Path.GetFileNameWithoutExtension(configPath)}_events.pos"))
    End Sub
    ''' <summary>
    ''' Deletes a file if it exists, reporting any failure to the console
    ''' </summary>
    ''' <param name="path"></param>
    Private Sub SaveDeleteFile(path As String)
        Try
            If IO.File.Exists(path) Then IO.File.Delete(path)
        Catch ex As Exception
            Console.WriteLine(String.Format("An unexpected error occurred: {0}", ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Console debugging
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub DisplayResults(result As ConfigResult)
        Console.WriteLine(String.Format("Pass {0}: {1}", result.PassNumber, result.Description))
        Console.WriteLine(String.Format("  Fixed Rate: {0:F2}%", result.FixedRatePercent))
        Console.WriteLine(String.Format("  Total Epochs: {0}", result.TotalEvents))
        Console.WriteLine(String.Format("  Fixed: {0}, Float: {1}, Other: {2}", result.FixedEvents, result.FloatEvents, result.OtherEvents))
        Console.WriteLine(String.Format("  Avg Satellites: {0:F1}", result.AverageSatelliteCount))
        Console.WriteLine(String.Format("  Output: {0}", IO.Path.GetFileName(result.OutputFile)))
    End Sub

    ''' <summary>
    ''' Analyses a .pos solution collection and returns statistics
    ''' </summary>
    ''' <param name="collection">Collection to analyse</param>
    ''' <returns>PosFileStats with aggregate statistics</returns>
    Private Function AnalysePosResults(collection As IndexedPositionCollection, Optional eventEpochs As List(Of Double) = Nothing) As PosFileStats
        Dim stats As New PosFileStats
        Dim avgSatsList As New List(Of Integer)
        ' Accumulators for event precision: mean standard deviation of the
        ' solutions at the event epochs
        Dim sdSum As Double = 0
        Dim sdCount As Integer = 0

        ' Classify the solution at each event epoch
        For Each flightStart In (If(eventEpochs, _eventEpochs))
            ' Both surrounding epochs must exist, but only the first is classified: Q 1 counts as
            ' fixed, Q 2 as float, and anything else as other.
            Dim startEpoch = collection.FindSurrounding(flightStart) ' Returns the epochs surrounding the specified event epoch

            stats.TotalEvents += 1
            If startEpoch.Item1 IsNot Nothing AndAlso startEpoch.Item2 IsNot Nothing Then
                If startEpoch.Item1.Q = 1 Then
                    stats.FixedEvents += 1
                ElseIf startEpoch.Item1.Q = 2 Then
                    stats.FloatEvents += 1
                Else
                    stats.OtherEvents += 1
                End If
                avgSatsList.Add(startEpoch.Item1.Ns)
                sdSum += startEpoch.Item1.Sdn
                sdCount += 1
            Else
                ' An event outside the solution coverage counts as 'other', so it lowers the fixed
                ' rate and ranks against the run.
                stats.OtherEvents += 1
            End If
        Next

        ' Calculate fixed rate percentage
        If stats.TotalEvents > 0 Then
            stats.FixedRatePercent = (stats.FixedEvents / stats.TotalEvents) * 100.0
        End If

        ' Calculate average satellite count
        If avgSatsList.Count > 0 Then
            stats.AverageSatelliteCount = avgSatsList.Average()
        End If

        ' Events without surrounding epochs carry no precision evidence and are not counted
        stats.MeanEventSd = If(sdCount > 0, sdSum / sdCount, Double.MaxValue)

        Return stats
    End Function

#Region "Progress Events"
    ''' <summary>Raised immediately before launching a processing pass.</summary>
    Public Event PassStarted(passNumber As Integer, description As String)

    ''' <summary>Raised when a wave's runs have been determined - the candidate
    ''' list, net of redundant runs, matches the reported total.</summary>
    Public Event WaveStarted(totalRuns As Integer)

    ''' <summary>Raised after a pass has completed.</summary>
    Public Event PassCompleted(result As ConfigResult)

    ''' <summary>Raised periodically during execution to pass live processing information.</summary>
    Public Event ProgressUpdated(seconds As Integer, timestamp As Date, quality As String, processingType As String)

    ''' <summary>
    ''' A pass has advanced in its processing time window: the fraction of the
    ''' window reached and the quality code of the latest solution - the data
    ''' for the chart's per-pass progress curves.
    ''' </summary>
    Public Event PassProgressUpdated(flightIndex As Integer, passNumber As Integer, windowFraction As Double, q As Integer)

    ''' <summary>
    ''' A flight ladder has started a wave of <paramref name="totalRuns"/> runs
    ''' </summary>
    Public Event FlightWaveStarted(flightIndex As Integer, totalRuns As Integer)

    ''' <summary>
    ''' A flight's live running processing percentage; the percentage is
    ''' indicative and may shift due to out-of-order writes.
    ''' </summary>
    Public Event FlightProgressUpdated(flightIndex As Integer, flightLabel As String, percent As Integer, timestamp As Date, quality As String)

    ''' <summary>
    ''' A flight has been completely processed
    ''' </summary>
    Public Event FlightCompleted(flightIndex As Integer, flightLabel As String, fixedRatePercent As Double, fixedEvents As Integer, totalEvents As Integer)

    ''' <summary>
    ''' A flight's optimisation failed.
    ''' </summary>
    Public Event FlightFailed(flightIndex As Integer, flightLabel As String, errorMessage As String)

    ''' <summary>Compute a flight's 0-100 processing percentage out of its window
    ''' seconds, taking the processing direction into account.
    ''' An unknown processing type carries the seconds straight through.
    ''' </summary>
    Private Shared Function ComputeFlightPercent(seconds As Integer, context As FlightRunContext) As Integer
        Dim duration As Double = context.Span.DurationSeconds
        If duration <= 0 Then Return 0
        ' Clamping keeps out-of-window seconds from pushing the percentage outside 0 to 100.
        seconds = Math.Max(0, Math.Min(seconds, CInt(Math.Round(duration))))
        ' Seconds running backwards mark the backward pass
        If context.LastSeconds >= 0 AndAlso seconds < context.LastSeconds Then
            context.Backward = True
        End If
        context.LastSeconds = seconds

        Dim fraction As Double
        Select Case (If(context.ProcessingType, "")).ToLower()
            Case "combined", "combined-nophasereset"
                ' The forward pass covers zero to fifty percent, the backward
                ' pass fifty to a hundred
                fraction = If(context.Backward, 50 + (duration - seconds) / duration * 50, seconds / duration * 50)
            Case "backward"
                ' Backward only runs from the end of the window, so 600 s of 600 reads 0% and 0 s
                ' reads 100%.
                fraction = (duration - seconds) / duration * 100
            Case Else
                fraction = seconds / duration * 100
        End Select
        Return CInt(Math.Min(100, Math.Max(0, Math.Round(fraction))))
    End Function

    Friend Sub ForwardChildFlightProgress(flightIndex As Integer, flightLabel As String, percent As Integer, timestamp As Date, quality As String)
        RaiseEvent FlightProgressUpdated(flightIndex, flightLabel, percent, timestamp, quality)
    End Sub

    Friend Sub ForwardChildPassStarted(passNumber As Integer, description As String)
        RaiseEvent PassStarted(passNumber, description)
    End Sub

    Friend Sub ForwardChildPassCompleted(result As ConfigResult)
        RaiseEvent PassCompleted(result)
    End Sub

    Friend Sub ForwardChildPassProgress(flightIndex As Integer, passNumber As Integer, windowFraction As Double, q As Integer)
        RaiseEvent PassProgressUpdated(flightIndex, passNumber, windowFraction, q)
    End Sub

    Friend Sub ForwardChildWaveStarted(flightIndex As Integer, totalRuns As Integer)
        RaiseEvent FlightWaveStarted(flightIndex, totalRuns)
    End Sub
#End Region
#Region "Reporting"
    ''' <summary>
    ''' Genarate a standard report from the optimisation of the relevant config files
    ''' </summary>
    ''' <param name="reportPath"></param>
    Public Sub GenerateReport(reportPath As String)
        Dim report As New StringBuilder()

        report.AppendLine("PPK Optimisation Report")
        report.AppendLine("======================")
        report.AppendLine()
        report.AppendLine(String.Format("Generated: {0}", DateTime.Now))
        report.AppendLine(String.Format("Target Fixed Rate: {0}%", _preferences.TargetFixedRate))
        report.AppendLine(String.Format("Process pool: up to {0} concurrent runs", ProcessPool.MaxConcurrentProcesses))
        report.AppendLine()

        If EphemerisWarnings.Count > 0 Then
            report.AppendLine("Warnings:")
            report.AppendLine("---------")
            For Each warning In EphemerisWarnings
                report.AppendLine(String.Format("- {0}", warning))
            Next
            report.AppendLine()
        End If

        If _bestConfig IsNot Nothing Then
            report.AppendLine("Best Result:")
            report.AppendLine("------------")
            report.AppendLine(String.Format("Pass {0}: {1}", _bestConfig.PassNumber, _bestConfig.Description))
            report.AppendLine(String.Format("Fixed Rate: {0:F2}%", _bestConfig.FixedRatePercent))
            report.AppendLine(String.Format("Total Events: {0}", _bestConfig.TotalEvents))
            report.AppendLine(String.Format("Fixed: {0}, Float: {1}, Other: {2}", _bestConfig.FixedEvents, _bestConfig.FloatEvents, _bestConfig.OtherEvents))
            report.AppendLine(String.Format("Configuration: {0}", _bestConfig.ConfigFile))
            report.AppendLine(String.Format("Output: {0}", _bestConfig.OutputFile))
            For Each navFile In If(_bestConfig.NavFiles, New String() {})
                report.AppendLine(String.Format("Nav file: {0}", navFile))
            Next
            report.AppendLine()
        End If

        If _flightResults IsNot Nothing Then
            report.AppendLine("Per-Flight Results:")
            report.AppendLine("-------------------")
            For Each flightResult In _flightResults
                report.AppendLine(String.Format("{0}: {1:F2}% fixed ({2}/{3}) - {4}",
                                                flightResult.Span.Label, flightResult.Stats.FixedRatePercent,
                                                flightResult.Stats.FixedEvents, flightResult.Stats.TotalEvents,
                                                flightResult.Winner?.Description))
            Next
            report.AppendLine()
        End If

        If _allResults.Count > 0 Then
            report.AppendLine("All Passes:")
            report.AppendLine("-----------")
            report.AppendLine(String.Format("{0,-6} {1,-44} {2,10} {3,8} {4,8} {5,8} {6,6} {7,8} {8,8}  {9}", "Pass", "Description", "Fixed %", "Fixed", "Float", "Other", "Sats", "Sd(m)", "Time(s)", "Result"))
            report.AppendLine(New String("-"c, 124))
            ' -1 matches no pass, so no row is marked WINNER when there is no best config.
            Dim bestPassNumber As Integer = If(_bestConfig?.PassNumber, -1)
            For Each result In _allResults.OrderBy(Function(r) r.PassNumber)
                Dim verdict As String = If(result.PassNumber = bestPassNumber, "WINNER",
                                           If(result.Stopped, "stopped (target reached)",
                                           If(Not result.Success, "failed", "")))
                ' "-" marks both runs without standard-deviation evidence and runs with no
                ' statistics.
                Dim meanSd As String = If(result.MeanEventSd = Double.MaxValue OrElse result.MeanEventSd = 0, "-", result.MeanEventSd.ToString("F3"))
                report.AppendLine(String.Format("{0,-6} {1,-44} {2,10:F2} {3,8} {4,8} {5,8} {6,6:F1} {7,8} {8,8:F0}  {9}",
                                               result.PassNumber, result.Description, result.FixedRatePercent,
                                               result.FixedEvents, result.FloatEvents, result.OtherEvents,
                                               result.AverageSatelliteCount, meanSd, result.ElapsedSeconds, verdict))
            Next
        End If
        IO.File.WriteAllText(reportPath, report.ToString())
        Console.WriteLine()
        Console.WriteLine(String.Format("Report saved to: {0}", reportPath))
    End Sub
    Public Sub Cancel()
        _cancellationRequested = True
        ' Pass the cancellation on to the multi-flight ladders currently under way
        SyncLock _activeChildren
            ' Cancellation reaches each flight ladder that is running; ladders that register later
            ' see the flag themselves.
            For Each child In _activeChildren
                child.Cancel()
            Next
        End SyncLock
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing stops any runs still in progress through the same flag as Cancel.
        _cancellationRequested = True
    End Sub
#End Region

End Class
