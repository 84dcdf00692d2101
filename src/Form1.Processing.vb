Imports System.IO

Partial Public Class Form1

    Delegate Sub InvokeWithString(text As String)

    Public Sub ShowProcessingSpinner(msg As String)
        status.Text = msg
        status.Visible = True
        ProcessingPictureBox.Visible = True
    End Sub

    Public Sub HideProcessingSpinner()
        status.Visible = False
        ProcessingPictureBox.Visible = False
    End Sub

    ''' <summary>
    ''' Runs f on a worker thread while the UI keeps pumping messages (so the spinner animates).
    ''' </summary>
    Private Function RunWithSpinnerPump(Of T)(f As Func(Of T)) As T
        Dim job = Task.Run(f)
        While Not job.IsCompleted
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return job.Result
    End Function

    ''' <summary>
    ''' Creates the processing folder, or removes the previous run's files from it. The def*.conf files
    ''' (best configurations of the previous run) are kept for the optimiser's warm start.
    ''' </summary>
    Private Function CreateOrEmptyProcessingFolder(folder As String) As Boolean
        Try
            Directory.CreateDirectory(folder)
            For Each f In Directory.GetFiles(folder)
                If Not Path.GetFileName(f).StartsWith("def", StringComparison.OrdinalIgnoreCase) Then File.Delete(f)
            Next
            Return True
        Catch ex As Exception
            MessageBox.Show("Unable to prepare the processing folder " & folder & ": " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub ClearResultsDataGridView()
        extractedForwardCameraCoordinates.Clear()
        PopulateQualityStatResults()
    End Sub

    ''' <summary>
    ''' Counts the cameras per accuracy class, with the thresholds of the map colours.
    ''' </summary>
    Private Sub PopulateQualityStatResults()
        Dim acc = extractedForwardCameraCoordinates.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r(4))).ToArray()
        Dim show = Sub(l As Label, n As Integer) l.Text = $"{n} ({If(acc.Length = 0, 0, n * 100 / acc.Length):0}%)"
        show(Fixed03StatLabel, acc.Count(Function(a) a <= 0.03))
        show(Fixed15StatLabel, acc.Count(Function(a) a > 0.03 AndAlso a <= 0.15))
        show(FloatStatLabel, acc.Count(Function(a) a > 0.15 AndAlso a <= 0.5))
        show(AutonomousStatLabel, acc.Count(Function(a) a > 0.5))
    End Sub

    Private Sub UpdateEventFileStatus(ok As Boolean)
        ImportTimestampButton.IconToggled = ok AndAlso eventEpochs.Count > 0
    End Sub

    ''' <summary>
    ''' Step 1: imports the drone log (or several flights of one mission), converts raw logs to RINEX and
    ''' loads the marker file found beside each log.
    ''' </summary>
    Private Sub ImportLogButton_Click(sender As Object, e As EventArgs) Handles ImportLogButton.Click
        Dim logs As List(Of String)
        Using ofd As New OpenFileDialog With {.Filter = "Drone Log File|*.obs;*.rtk;*.bin;*.dat;*.ubx", .Multiselect = True}
            If ofd.ShowDialog() <> DialogResult.OK Then Return
            logs = ofd.FileNames.Select(AddressOf PreferRawLogIfAvailable).ToList()
            Dim candidates = FindFlightCandidates(logs.ToArray())
            If candidates.Count > 1 Then
                Using prompt As New MultiFlightPrompt(candidates)
                    If prompt.ShowDialog(Me) = DialogResult.OK AndAlso prompt.SelectedLogFiles.Count > 0 Then logs = prompt.SelectedLogFiles
                End Using
            End If
        End Using
        ' A RINEX log whose times can't be read is refused before the session changes.
        If logs.Any(Function(l) Path.GetExtension(l).ToLower() = ".obs" AndAlso Not ProcessRinexFile(l)) Then Return
        ShowProcessingSpinner("Reading the log file, please wait...")
        Application.DoEvents()
        flightSet.Clear()
        For Each log In logs
            ' The events come first: their GPS time dates the raw log for the conversion.
            Dim marker = FindMarkerForLog(log)
            If marker IsNot Nothing Then ProcessEventFile(marker) Else PopulateEventCollections(New List(Of EventData))
            Dim obs = log
            If marker IsNot Nothing AndAlso {".bin", ".dat", ".rtk"}.Contains(Path.GetExtension(log).ToLower()) AndAlso rtcmConvert(log) Then obs = Path.ChangeExtension(log, ".obs")
            If Path.GetExtension(obs).ToLower() = ".obs" Then ProcessRinexFile(obs)
            flightSet.Add(New FlightData With {.SelectedLogPath = log, .ObsPath = obs, .EventFilePath = marker, .StartTime = t_start, .EndTime = t_end,
                          .Events = If(marker Is Nothing, New List(Of EventData), ReadMarkerEvents(marker, True))})
        Next
        If flightSet.IsMultiFlight Then
            PopulateEventCollections(flightSet.AllEvents)
            t_start = flightSet.UnionStartTime
            t_end = flightSet.UnionEndTime
            time_label_gps.Text = t_start.ToLocalTime().ToString("yyyy.M.d HH:mm") & " to " & t_end.ToLocalTime().ToString("yyyy.M.d HH:mm")
        End If
        AircraftLog.Text = flightSet.Flights(0).ObsPath
        DroneLogPathLabel.Text = String.Join(", ", flightSet.Flights.Select(Function(f) f.SelectedLogPath))
        folder_path = If(flightSet.IsMultiFlight, flightSet.CommonFolderPath, flightSet.Flights(0).FolderPath)
        cors_dir = folder_path & "\"
        UpdateEventFileStatus(flightSet.Flights.All(Function(f) f.EventFilePath IsNot Nothing))
        HideProcessingSpinner()
        ImportLogButton.IconToggled = True
        ImportBaseButton.Enabled = True
        Base_station_frm.OpenBase.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens the processed trajectory in RTKLIB's plot viewer.
    ''' </summary>
    Private Sub view_graph_Click(sender As Object, e As EventArgs) Handles view_graph.Click
        Plot_Process = Process.Start(Path.Combine(Application.StartupPath, "bin", "rtkplot.exe"), """" & Path.Combine(folder_path, "_processing", "PPK_Out.pos") & """")
    End Sub
End Class
