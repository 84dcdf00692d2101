Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Math
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports RestSharp
Imports MathNet.Numerics
Imports MathNet.Numerics.Statistics
Imports Newtonsoft.Json.Linq


Partial Public Class Base_station_frm
    Inherits Form

    Private Async Sub OpenBase_Click(sender As Object, e As EventArgs) Handles OpenBase.Click
        BaseLog.Text = ""
        ant_type.Text = "Unknown"
        apc_text.Text = "0"

        Form1.BaseFilePathLabel.Text = ""
        Form1.base_rinex = ""
        Form1.rinexNavFiles = Nothing
        Form1.geo_cnt = 0
        Dim convbin_opts As String = " "
        rnx_hdr_projected.Checked = False
        Dim obsFiles As New List(Of String)

        OpenFileDialog2.Filter = "Rinex Files|*.*o;*.obs;*.rnx;*.crx|ZaldeLin_Base Station Log File|*.ppk|UBX Log File|*.UBX|DJI Base Station RTCM Log|*.DAT"
        Form1.TimeOverlapGraphPanel.Visible = False

        Dim successfullyImported As Boolean = True

        If OpenFileDialog2.ShowDialog = DialogResult.OK Then


            ' DoEvents lets the busy image paint before the conversions block the UI thread.
            PictureBox1.Show()
            PictureBox1.Refresh()
            Application.DoEvents()

            Form1.ProcessButton.IconToggled = False
            Form1.OpenImageFolderButton.IconToggled = False
            Form1.ImportBaseButton.IconToggled = False

            ant_type.Text = "Unknown"
            apc_text.Text = "0"

            ' An unset DateTime means Step 1 has not run, and the trim window below depends on
            ' both times.
            If Form1.t_start = Nothing Or Form1.t_end = Nothing Then
                MessageBox.Show("The rover log file has not been processed yet. Please complete Step 1 before importing the base station file.", "Warning")
                PictureBox1.Hide()
                Exit Sub
            End If

            ' Determine processing time
            Dim adjustedTStart As DateTime = Form1.t_start.AddSeconds(-120)
            Dim adjustedTEnd As DateTime = Form1.t_end.AddSeconds(120)
            ' The window reaches 120 seconds past each end of the flight, so a flight from
            ' 10:00:00 to 10:20:00 is trimmed to 09:58:00 through 10:22:00 in the convbin format.
            convbin_opts = " -ts " & adjustedTStart.ToString("yyyy/M/d HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) &
                        " -te " & adjustedTEnd.ToString("yyyy/M/d HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " "

            ' Process files
            Dim rinexHelper As New Rinex()
            Dim navFiles As New List(Of String)
            For Each selectedFile As String In OpenFileDialog2.FileNames
                Dim ext As String = Path.GetExtension(selectedFile).ToLower()
                Dim convertArgs As String = Nothing

                If (ext = ".ppk") Then
                    convertArgs = String.Format("""{0}""{1}-r nov -os -od -ol -oi -v 2.11", selectedFile, convbin_opts)
                ElseIf (ext = ".ubx") Then
                    convertArgs = String.Format("""{0}""{1}-r ubx -ol -os -od -oi -v 3.03", selectedFile, convbin_opts)
                ElseIf (ext = ".dat") Then
                    ' RTCM logs are converted without the -ts/-te window, so the whole log is
                    ' kept.
                    convertArgs = String.Format("""{0}"" -r rtcm3 -od -os -oi -ot -ol -v 3.03", selectedFile)
                End If

                If (convertArgs IsNot Nothing) Then
                    Dim outputFileName As String = Path.Combine(Path.GetDirectoryName(selectedFile), Path.GetFileNameWithoutExtension(selectedFile))
                    Try
                        ' Earlier .obs and .nav outputs are removed first, so a leftover file is
                        ' not read as this run's result if convbin writes nothing. Delete errors
                        ' are ignored.
                        If (IO.File.Exists(String.Format("{0}.obs", outputFileName))) Then
                            Kill(String.Format("{0}.obs", outputFileName))
                        End If
                        If (IO.File.Exists(String.Format("{0}.nav", outputFileName))) Then
                            Kill(String.Format("{0}.nav", outputFileName))
                        End If
                    Catch ex As Exception

                    End Try

                    ' Set RTCM file creation date using the first mark time.
                    Try
                        ' The lower bound keeps the time at or after the Windows file-time epoch,
                        ' which SetCreationTimeUtc requires.
                        If (ext = ".dat" AndAlso Form1.firstMarkTime > DateTime.FromFileTimeUtc(0) AndAlso Form1.firstMarkTime <= DateTime.MaxValue) Then
                            File.SetCreationTimeUtc(selectedFile, Form1.firstMarkTime)
                            File.SetLastWriteTime(selectedFile, Form1.firstMarkTime)
                        End If
                    Catch fileEx As Exception
                        ' Non-fatal: file timestamps may be ignored if set to an invalid value
                    End Try

                    RunExternalTool("bin\convbin.exe", convertArgs)
                    ' From here the converted .obs output stands in for the log and is checked
                    ' like any selected RINEX file.
                    selectedFile = String.Format("{0}.obs", outputFileName)
                End If

                ' Only files whose header reports observation data are kept. Navigation files and
                ' unreadable files are dropped without a message.
                Dim versionTypeInfo = rinexHelper.GetVersionAndType(selectedFile)
                If versionTypeInfo IsNot Nothing AndAlso versionTypeInfo.IsObs() Then
                    obsFiles.Add(selectedFile)
                End If
            Next

            If obsFiles.Count = 0 Then
                MessageBox.Show("The selected files are not valid RINEX files.", "No valid files found")
                successfullyImported = False
            ElseIf obsFiles.Count <> OpenFileDialog2.FileNames.Length Then
                MessageBox.Show("Some of the selected files were invalid and have been excluded from processing.", "Invalid files found")
            End If

            If successfullyImported Then
                If obsFiles.Count > 1 Then
                    Dim fileInfo As New FileInfo(obsFiles.First())
                    ' Several observation files are handed on as one wildcard path. An empty
                    ' pattern means no wildcard covers only the selected files, so the import
                    ' stops.
                    Dim wildcardPattern As String = BaseStationSelectionHelper.FindWildcardPattern(obsFiles.ToArray())
                    Dim wildcard As String = ""
                    If Not String.IsNullOrEmpty(wildcardPattern) Then
                        wildcard = wildcardPattern
                        Form1.base_rinex = Path.Combine(fileInfo.Directory.ToString(), wildcard)
                        Form1.base_rinex_files = obsFiles.ToArray()
                        BaseLog.Text = Path.Combine(fileInfo.Directory.ToString(), wildcard)
                    Else
                        MessageBox.Show("Wildcards are used in the processing of multiple files. We detected that the pattern would inadvertently include unselected files, which could affect processing. To continue, please move the selected files into their own folder and reselect them.")
                        successfullyImported = False
                    End If
                Else
                    If obsFiles.Count > 0 Then
                        Form1.base_rinex = obsFiles.First()
                        Form1.base_rinex_files = {obsFiles.First()}
                        BaseLog.Text = obsFiles.First()
                    End If
                End If
            End If

            If successfullyImported Then
                navFiles = rinexHelper.GetNavigationFilePaths(obsFiles.ToArray(), {Form1.AircraftLog.Text})
                If navFiles.Count > 0 Then
                    ' Each navigation path is quoted and the paths are joined by spaces so they
                    ' can go straight onto a command line.
                    Form1.nav_rinex = String.Join(" ", navFiles.Select(Function(f) """" & f & """"))
                    Form1.rinexNavFiles = navFiles.ToArray()
                Else
                    Form1.nav_rinex = ""
                    Form1.rinexNavFiles = Nothing
                End If
            End If

            ' After a failed import, navigation settings are cleared so a previous import's files
            ' are not processed with the new state.
            If Not successfullyImported Then
                Form1.nav_rinex = ""
                Form1.rinexNavFiles = Nothing
            End If

            If successfullyImported Then
                ' Parsing the observation files can still reject the import after the navigation
                ' files are set.
                successfullyImported = Await ParseObservationFiles(obsFiles.ToArray())

            End If

            If successfullyImported Then
                Form1.ImportBaseButton.IconToggled = True
                BaseLog.Text = Form1.base_rinex
                Form1.BaseFilePathLabel.Text = Form1.base_rinex
                If rnx_hdr_projected.Checked = True Then
                    rnx_header_wgs(firstObsRinexInfo)
                End If
            Else
                BaseLog.Text = ""
                Form1.base_rinex = ""
                Form1.ProcessButton.IconToggled = False
                Form1.OpenImageFolderButton.IconToggled = False
                Form1.ImportBaseButton.IconToggled = False
                OpenBase.IconToggled = False
            End If

            If BaseLog.Text <> "" And Form1.AircraftLog.Text <> "" Then
                Form1.ProcessButton.Enabled = True
            End If

            ' These checks decide the final state and override the one above. Processing is
            ' enabled only with a rover log, and then either when single_radio is checked or when
            ' a base file is set.
            If Not Form1.AircraftLog.Text = "" And single_radio.Checked = True Then
                Form1.ProcessButton.Enabled = True
            Else
                Form1.ProcessButton.Enabled = False
            End If

            If Not Form1.AircraftLog.Text = "" And single_radio.Checked = False Then
                If BaseLog.Text <> "" Then
                    Form1.ProcessButton.Enabled = True
                Else
                    Form1.ProcessButton.Enabled = False
                End If
            End If
            PictureBox1.Hide()
            Application.DoEvents()
        End If
    End Sub


    Private Async Sub Base_station_frm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If My.Computer.FileSystem.FileExists(Application.StartupPath & "\api.lst") Then
            Dim lines() As String = IO.File.ReadAllLines(Application.StartupPath & "\api.lst")
            ' Only the first line of api.lst is used.
            If lines.Length > 0 Then
                allday_api.Text = lines(0)
            End If
        End If
        dd.Checked = True  ' max_data
        CorsGridView.Columns(1).Visible = False
        CorsGridView.Columns(2).Visible = False
        CorsGridView.Columns(3).Visible = False
        CorsGridView.Columns(5).HeaderText = IIf(Form1.isUS, "Distance (Miles)", "Distance (Kilometers)")
        If TabControl1.SelectedTab.TabIndex = TabPage1.TabIndex Then
            Await get_cors_stations_async()
        End If

    End Sub

    Private Async Function get_cors_stations_async() As Task
        ' If a load is already in progress, return immediately — don't reload
        If _corsLoading Then Return
        ' Already loaded for this flight — don't reload
        If _corsService IsNot Nothing AndAlso _corsLoadedFor = Form1.t_start Then Return

        _corsLoading = True
        ' The loading label shows only on the first load. Later reloads keep the current grid
        ' visible.
        If _corsService Is Nothing Then CorsLoadingLabel.Visible = True
        ' Capture data needed by the thread BEFORE switching threads.
        Dim dataDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim providersPath As String = Path.Combine(dataDir, "Data/providers.kgu")
        Dim stationsPath As String = Path.Combine(dataDir, "Data/stations.kgu")
        Dim flightLat As Double = Form1.djI_lat
        Dim flightLon As Double = Form1.dji_long
        Dim tStart As DateTime = Form1.t_start
        Dim tEnd As DateTime = Form1.t_end
        Dim isUS As Boolean = Form1.isUS
        Try
            ' The resolver runs on a worker thread and uses only the values captured above, not
            ' form controls.
            Dim corsResult = Await Task.Run(Function()
                                                Return New CorsStationResolver(_corsCache).ResolveStations(
                                                      providersPath, stationsPath,
                                                      flightLat, flightLon,
                                                      tStart, tEnd, isUS)
                                            End Function)

            ' After the Await, execution is back on the UI thread, so the grid can be updated
            ' directly.
            CorsGridView.AutoGenerateColumns = False
            CorsGridView.DataSource = corsResult
            CorsGridView.Update()
            CorsCountLabel.Text = If(corsResult.Count = 1, "1 station found", $"{corsResult.Count} stations found")
            CorsCountLabel.Visible = True
            ' This is set only on success, so a failed load is retried on the next call.
            _corsLoadedFor = tStart
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to load CORS stations")
        Finally
            CorsLoadingLabel.Visible = False
            ' Resetting in Finally means an exception never leaves later loads blocked.
            _corsLoading = False
        End Try
    End Function

End Class
