' Modal dialog that runs a ProcessingManager, mirrors its events in labels, a progress bar and a
' status box, and turns the result into camera positions. The constructor builds the manager from
' the preferences, time window, event epochs and base position strings. OnShown starts the run as
' soon as the dialog appears. ProduceCameras writes beside confPath, which only EnableOptimisation
' sets, so that call needs to come before the dialog is shown. The ProcessCompleted handler stores
' the winning ConfigResult in best, which is read after the await. The dialog closes itself with
' Cancel only when the user cancelled, and with OK otherwise.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Step 4: runs the PPK optimisation (ProcessingManager) while showing its progress and per-flight
''' status, then interpolates the camera positions from the best solution. OK = done, Cancel = cancelled.
''' </summary>
Public Class ProcessingDialog
    Inherits Form

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to the manager created in the constructor.
    ''' </summary>
    Private WithEvents mgr As ProcessingManager
    Private ReadOnly exe, roverObs, baseRinex As String
    Private ReadOnly navFiles As String()
    Private ReadOnly eventEpochs As List(Of Double)
    Private ReadOnly duration As Double
    Private confPath As String
    Private best As ConfigResult
    Private cancelled As Boolean
    Private ReadOnly passLabel As New Label With {.Location = New Point(12, 10), .Size = New Size(560, 18), .Text = "Starting..."}
    Private ReadOnly timeLabel As New Label With {.Location = New Point(12, 30), .Size = New Size(560, 18)}
    Private ReadOnly progress As New ProgressBar With {.Location = New Point(12, 52), .Size = New Size(560, 20)}
    Private ReadOnly statusBox As New FlightStatusBox With {.Location = New Point(12, 80), .Size = New Size(560, 180)}
    Private WithEvents cancelBtn As New Button With {.Text = "Cancel", .Location = New Point(497, 268)}

    ''' <summary>One line per flight of a multi-flight mission (empty for a single flight).</summary>
    Public ReadOnly Property FlightSummaries As New List(Of String)
    Public Property CameraCoordinatesData As List(Of CameraCoordinateData)

    Public Sub New(rnx2rtkpExe As String, prefs As PreferencesData, tStart As Date, tEnd As Date, eventEpochs As List(Of Double),
                   roverObs As String, baseRinex As String, navFiles As String(), N As String, E As String, H As String,
                   flightSpans As List(Of FlightSpan))
        exe = rnx2rtkpExe
        Me.roverObs = roverObs
        Me.baseRinex = baseRinex
        Me.navFiles = navFiles
        Me.eventEpochs = eventEpochs
        ' Math.Max makes the duration at least one second, so OnProgress never divides by zero or
        ' a negative span when tEnd is not after tStart.
        duration = Math.Max(1, (tEnd - tStart).TotalSeconds)
        ' Invariant culture means the base coordinates always use "." as decimal point, e.g.
        ' "-33.5", whatever the user's locale. Text that is not numeric throws FormatException
        ' here, before the form is built.
        mgr = New ProcessingManager(prefs, tStart, tEnd, eventEpochs) With {.FlightSpans = flightSpans,
            .BaseLatitude = Double.Parse(N, CultureInfo.InvariantCulture), .BaseLongitude = Double.Parse(E, CultureInfo.InvariantCulture),
            .BaseHeight = Double.Parse(H, CultureInfo.InvariantCulture)}
        Text = "Processing GPS Data"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ' With no control box, the Cancel button is the only way for the user to end the run.
        ControlBox = False
        ClientSize = New Size(584, 302)
        Controls.AddRange({passLabel, timeLabel, progress, statusBox, cancelBtn})
    End Sub

    Public Sub EnableOptimisation(confPath As String, folder As String, targetPct As Integer, defaultConf As String)
        Me.confPath = confPath
        mgr.EnableOptimisation(confPath, folder, targetPct)
        mgr.DefaultConfigFile = defaultConf
    End Sub

    ''' <summary>
    ''' As an Async Sub, OnShown returns to the message loop at the Await, so the dialog keeps
    ''' painting and handling Cancel while processing runs.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            ' The Await resumes on the UI thread, so ProduceCameras and the DialogResult
            ' assignment run there.
            Await mgr.RunProcessAsync(exe, roverObs, baseRinex, navFiles)
            ' best stays Nothing when no ProcessCompleted event was raised, and then no cameras
            ' are produced.
            If Not cancelled AndAlso best IsNot Nothing Then ProduceCameras()
        Catch ex As Exception
            ' Exceptions from the run or from ProduceCameras are logged and not rethrown, so the
            ' dialog still closes with OK.
            Logging.Logger.Error(ex, "PPK processing failed")
        End Try
        ' Setting DialogResult on a modal form closes it.
        DialogResult = If(cancelled, DialogResult.Cancel, DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Interpolates the cameras from the winning solution (per flight for a mission, with the combined
    ''' trajectory as fallback), keeps the winning configs for the next run's warm start and the
    ''' solution as _processing\PPK_Out.pos.
    ''' </summary>
    Private Sub ProduceCameras()
        Dim folder = Path.GetDirectoryName(confPath)
        ' No per-flight results means a single flight: the cameras come straight from the best
        ' solution.
        If mgr.FlightResults Is Nothing Then
            CameraCoordinatesData = CameraCoordinatesHelper.Convert(eventEpochs, best.ProcessedEpochs)
            ' The winning config overwrites confPath only when best succeeded.
            If best.Success Then File.Copy(best.ConfigFile, confPath, True)
        Else
            ' The combined trajectory is read and sorted once, then passed to every flight as its
            ' fallback.
            Dim mission = New IndexedPositionCollection(PosFileReader.ReadPosFile(best.OutputFile))
            mission.Sort()
            CameraCoordinatesData = New List(Of CameraCoordinateData)
            For Each fr In mgr.FlightResults
                ' Passes how many cameras earlier flights already produced, e.g. 120 after a first
                ' flight of 120 events. A flight with no winner passes Nothing, leaving only the
                ' mission trajectory.
                CameraCoordinatesData.AddRange(CameraCoordinatesHelper.Convert(fr.Span.EventEpochs, fr.Winner?.ProcessedEpochs, CameraCoordinatesData.Count, mission))
                FlightSummaries.Add($"{fr.Span.ObsPath} ({fr.Span.Label}: {fr.Stats.FixedRatePercent:F1}% fixed, {fr.Stats.FixedEvents}/{fr.Stats.TotalEvents} events)")
                ' Characters invalid in file names are split out and joined with "_", so a
                ' ShortLabel "A/B" gives def_A_B.conf. Flights without a winner write no file.
                If fr.Winner IsNot Nothing Then File.Copy(fr.Winner.ConfigFile, Path.Combine(folder, $"def_{String.Join("_", fr.Span.ShortLabel.Split(Path.GetInvalidFileNameChars()))}.conf"), True)
            Next
        End If
        ' The combined output is kept as PPK_Out.pos beside the config, replacing any earlier
        ' copy.
        If File.Exists(best.OutputFile) Then File.Copy(best.OutputFile, Path.Combine(folder, "PPK_Out.pos"), True)
    End Sub

    ' The manager raises its events on worker threads.
    Private Sub Ui(a As Action)
        ' BeginInvoke queues the work on the UI thread without blocking the manager's thread.
        ' Events arriving before the handle exists are dropped.
        If IsHandleCreated Then BeginInvoke(a)
    End Sub

    Private Sub OnPassStarted(n As Integer, description As String) Handles mgr.PassStarted
        Ui(Sub() passLabel.Text = $"Pass {n}: {description}")
    End Sub

    Private Sub OnPassCompleted(n As Integer, description As String, fixedRate As Double, fixedCount As Integer, totalCount As Integer, epochs As IndexedPositionCollection) Handles mgr.PassCompleted
        Ui(Sub() statusBox.AppendStatusLine($"Pass {n}: {description} - {fixedRate:F1}% fixed ({fixedCount}/{totalCount} events)"))
    End Sub

    Private Sub OnProgress(seconds As Integer, timestamp As Date, quality As String, processingType As String) Handles mgr.ProgressUpdated
        Ui(Sub()
               ' Elapsed seconds become a percentage of the window: 450 s of 1800 s gives 25. The
               ' value is clamped because ProgressBar rejects values outside 0 to 100.
               progress.Value = CInt(Math.Max(0, Math.Min(100, seconds * 100 / duration)))
               timeLabel.Text = $"{processingType} {timestamp:yyyy/MM/dd HH:mm:ss} {quality}"
           End Sub)
    End Sub

    Private Sub OnFlightProgress(index As Integer, label As String, percent As Integer, timestamp As Date, quality As String) Handles mgr.FlightProgressUpdated
        Ui(Sub()
               ' Flight progress arrives as a percentage already, so it is only clamped.
               progress.Value = Math.Max(0, Math.Min(100, percent))
               timeLabel.Text = $"Flight {label}: {percent}% {timestamp:HH:mm:ss} {quality}"
           End Sub)
    End Sub

    Private Sub OnFlightCompleted(index As Integer, label As String, fixedRate As Double, fixedEvents As Integer, totalEvents As Integer) Handles mgr.FlightCompleted
        Ui(Sub() statusBox.AppendStatusLine($"Flight {label}: done, {fixedRate:F1}% fixed ({fixedEvents}/{totalEvents} events)"))
    End Sub

    Private Sub OnFlightFailed(index As Integer, label As String, message As String) Handles mgr.FlightFailed
        Ui(Sub() statusBox.AppendStatusLine($"Flight {label}: failed - {message}"))
    End Sub

    Private Sub OnCompleted(result As ConfigResult) Handles mgr.ProcessCompleted
        ' Only stored here; OnShown reads it after the await.
        best = result
    End Sub

    Private Sub OnFailed(message As String) Handles mgr.ProcessFailed
        ' Only logged; the dialog still closes with OK unless the user cancelled.
        Logging.Logger.Error("PPK processing failed: " & message)
    End Sub

    Private Sub cancelBtn_Click(sender As Object, e As EventArgs) Handles cancelBtn.Click
        ' The flag is set before Cancel, so OnShown chooses the Cancel result and skips
        ' ProduceCameras. Disabling the button stops a second cancel request.
        cancelled = True
        cancelBtn.Enabled = False
        mgr.Cancel()
    End Sub
End Class
