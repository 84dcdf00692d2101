' Saves and loads processing settings and runs the GNSS post-processing job for the main form.
' Saving writes four comma-separated lines (projection, geoid, camera, base) from the shared
' projection state and the camera and base-station forms, with the locale decimal separator turned
' into a period. Processing resets earlier results and temporary files, optionally unpacks
' downloaded US CORS archives, and turns the base station entry into WGS84 latitude, longitude and
' height strings. It then collects navigation files and hands everything to a ProcessingDialog
' whose camera coordinates go to extract_cameras. Shared fields such as Projection, decimal_char,
' folder_path, t_start, t_end and eventEpochs must already be set by earlier steps.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.IO
Imports System.Threading
Imports Newtonsoft
Imports RestSharp

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Writes the settings file in a fixed line order: Projection, Geoid, Camera, Base. For
    ''' example, a Local_CS projection named "site" is written as "Projection,Local_CS,site".
    ''' </summary>
    Private Sub SaveSettingsButton_Click(sender As Object, e As EventArgs) Handles SaveSettingsButton.Click


        ' Declared outside the Try so the Finally block can close the writer even when a write in
        ' the middle fails.
        Dim sw_ As IO.StreamWriter = Nothing
        Dim cs_s = ""


        SaveFileDialog2.Filter = "Setting File|*.psf"
        SaveFileDialog2.Title = "Save Settings"

        Try
            If SaveFileDialog2.ShowDialog = DialogResult.OK Then
                sw_ = My.Computer.FileSystem.OpenTextFileWriter(SaveFileDialog2.FileName, False)


                ' Each projection mode maps to a tag plus the text of the matching CS_form
                ' control. Global and GDA2020 both write "Projected" with the selected projection
                ' text, so both are stored under the same tag.
                If Projection = "WGS84" Then
                    cs_s = "WGSGG"

                ElseIf Projection = "Global" Then
                    cs_s = "Projected," + CS_form.selected_global_proiection.Text

                ElseIf Projection = "JGD" Then
                    cs_s = "JGD," + CS_form.selected_global_proiection.Text

                ElseIf Projection = "EPSG" Then
                    cs_s = "EPSG," + CS_form.epsg_text.Text
                ElseIf Projection = "Proj4" Then
                    cs_s = "Proj4," + CS_form.proj4_string_txt.Text
                ElseIf Projection = "Local_CS" Then
                    cs_s = "Local_CS," + local_projection
                ElseIf Projection = "GDA2020" Then
                    cs_s = "Projected," + CS_form.selected_global_proiection.Text
                Else
                    ' With no item selected, SelectedItem.ToString throws; the Catch below reports
                    ' it and the partly written file is closed by Finally.
                    cs_s = "Local," + CS_form.local_cslist.SelectedItem.ToString

                End If


                sw_.WriteLine("Projection," + cs_s)
                sw_.WriteLine("Geoid," + geoid_name)

                Dim camera_type = Camera_form.cameratype.SelectedItem.ToString
                Dim lev_y = Camera_form.RoverHeight.Text
                Dim ground_h = Camera_form.groundheight.Text
                Dim lever_x = Camera_form.lever_x.Text
                Dim lever_y = Camera_form.lever_y.Text


                Dim b_h = Base_station_frm.BaseHeight.Text
                Dim E_CS = Base_station_frm.E_cs.Text
                Dim N_cs = Base_station_frm.N_cs.Text
                Dim H_cs = Base_station_frm.H_cs.Text
                Dim ap_c = Base_station_frm.apc_text.Text


                ' The settings line uses commas as field separators, so a comma decimal separator
                ' would split one value into two fields. With decimal_char "," a ground height of
                ' "1,5" is written as "1.5".
                If decimal_char <> "." Then

                    camera_type = camera_type.Replace(decimal_char, ".")
                    lev_y = lev_y.Replace(decimal_char, ".")
                    ground_h = ground_h.Replace(decimal_char, ".")
                    lever_x = lever_x.Replace(decimal_char, ".")
                    lever_y = lever_y.Replace(decimal_char, ".")


                    b_h = b_h.Replace(decimal_char, ".")
                    E_CS = E_CS.Replace(decimal_char, ".")
                    N_cs = N_cs.Replace(decimal_char, ".")
                    H_cs = H_cs.Replace(decimal_char, ".")
                    ap_c = ap_c.Replace(decimal_char, ".")

                End If


                sw_.WriteLine("Camera," + camera_type + "," + lev_y + "," + ground_h + "," + lever_x + "," + lever_y)
                ' The Base line stores northing before easting, unlike the E, N order of the form
                ' fields.
                sw_.WriteLine("Base," + N_cs + "," + E_CS + "," + H_cs + "," + b_h + "," + ap_c)

                ' Closing here and again in Finally is harmless, because closing an already closed
                ' StreamWriter does nothing.
                sw_.Close()

            End If
        Catch ex As Exception
            MessageBox.Show("Unable to save settings: " + ex.Message)
        Finally
            If sw_ IsNot Nothing Then sw_.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Process output events arrive on a worker thread, so Invoke moves each line to the UI thread
    ''' through Sync_Output. Any exception from Invoke, for example while the form is closing, is
    ''' swallowed.
    ''' </summary>
    Private Sub Async_Data_Received(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs)

        Try
            Invoke(New InvokeWithString(AddressOf Sync_Output), e.Data)
        Catch
        End Try

    End Sub

    Private Sub LoadSettingButton_Click(sender As Object, e As EventArgs) Handles LoadSettingsButton.Click

        load_settings()

    End Sub


    Private Sub ImportBaseButton_Click(sender As Object, e As EventArgs) Handles ImportBaseButton.Click
        Base_station_frm.ShowDialog()
    End Sub


    ''' <summary>
    ''' Sets the shared base_cs flag before showing CS_form modally.
    ''' </summary>
    Private Sub Label8_Click(sender As Object, e As EventArgs)

        base_cs = True
        CS_form.ShowDialog()

    End Sub

    ''' <summary>
    ''' Runs one full processing pass. A non-null sender means a user click; a Nothing sender means
    ''' a programmatic call, which converts RTCM without prompting and may switch AircraftLog to the
    ''' converted file. Every early Exit Sub after the spinner appears hides it first.
    ''' </summary>
    Private Sub ProcessButton_Click(sender As Object, e As EventArgs) Handles ProcessButton.Click

        TroubleshootResultsLinkLabel.Visible = False
        geoidCount = 0
        geoid0 = 0

        Dim time_start, time_end As DateTime

        time_start = DateTime.UtcNow

        ' An empty event list only warns. Choosing OK continues processing without timestamps.
        If eventEpochs.Count = 0 Then

            Dim sres = MessageBox.Show("No timestamps detected. Did you complete Step 2? Click OK To proceed Or Cancel To review And correct the issue before processing.", "Warning", MessageBoxButtons.OKCancel)

            If sres = DialogResult.Cancel Then

                Exit Sub

            End If

        End If

        Dim processing_folder As String = System.IO.Path.Combine(folder_path, "_processing")
        ' CreateOrEmptyProcessingFolder returning False stops processing before anything else is
        ' touched.
        If Not CreateOrEmptyProcessingFolder(processing_folder) Then
            Return
        End If

        ' In credit mode the whole local pipeline below is skipped and process_makeitaccurate runs
        ' instead.
        If credit Then
            process_makeitaccurate()
            Exit Sub
        End If


        Try
            ' Keeps only the .gz archives in the CORS folder, then extracts each one into the same
            ' folder. WaitForExit makes each extraction finish before the next starts and before
            ' the move step below.
            If us_cors Then
                If IO.Directory.Exists(cors_dir & "_CORS_US") Then

                    Dim sd As New DirectoryInfo(cors_dir & "_CORS_US")

                    'do not delete gz files
                    For Each file2 In sd.GetFiles("*.*").Select(Function(f) f.FullName).ToArray
                        If Not file2.Contains(".gz") Then
                            Kill(file2)
                        End If

                    Next
                    'Extract each -gz file
                    Dim s7z = sd.GetFiles("*.gz").Select(Function(f) f.FullName).ToArray
                    Dim p = New ProcessStartInfo
                    p.FileName = Application.StartupPath & "\bin\7z.exe"
                    p.WindowStyle = ProcessWindowStyle.Hidden

                    For Each line In s7z
                        ' Uses the archiver's e command (extract without folder structure) with -o
                        ' as the output folder; both paths are quoted so spaces survive.
                        p.Arguments = "e """ & line & """ -o""" & cors_dir & "_CORS_US\"""
                        Using proc = Process.Start(p)
                            proc.WaitForExit()
                        End Using

                    Next
                End If


                ' The CORS subfolder is emptied and then refilled only with files just extracted,
                ' so no station files from an earlier run remain.
                If Not Directory.Exists(cors_dir & "_CORS_US\CORS") Then
                    Directory.CreateDirectory(cors_dir & "_CORS_US\CORS")
                End If
                'Delete unwanted zip and copy files to us_cors directory
                Dim cordir As New DirectoryInfo(cors_dir & "_CORS_US\CORS")
                'remove exiting files in us_cors/cors
                For Each file1 In cordir.GetFiles("*.*").Select(Function(f) f.FullName).ToArray()

                    Kill(file1)


                Next

                Dim s = New DirectoryInfo(cors_dir & "_CORS_US")

                ' GetFiles reads only the top level, so files already inside the CORS subfolder
                ' are not moved again.
                For Each file3 In s.GetFiles("*.*").Select(Function(f) f.FullName).ToArray()
                    If Not file3.Contains(".gz") Then
                        Dim fn = IO.Path.GetFileName(file3)
                        My.Computer.FileSystem.MoveFile(file3, cors_dir & "_CORS_US\CORS\" & fn)
                    End If

                Next
            End If


        Catch ex As Exception

        End Try
        ShowProcessingSpinner("Please wait")

        ' DoEvents plus a short sleep lets the spinner paint before the blocking work that
        ' follows.
        Application.DoEvents()
        Thread.Sleep(200)


        ' A user click re-runs RTCM conversion and, if the results grid has more than one row,
        ' asks before clearing earlier results. Cancel stops here.
        If Not sender Is Nothing Then
            rtcmConvert(AircraftLog.Text, True)

            If DataGridView1.Rows.Count > 1 Then
                Dim reprocess = MessageBox.Show("Do you want to re-process the data?", "Info", MessageBoxButtons.OKCancel)
                If (reprocess = DialogResult.Cancel) Then
                    HideProcessingSpinner()

                    Exit Sub
                ElseIf (reprocess = DialogResult.OK) Then
                    OpenImageFolderButton.IconToggled = False

                    ClearResultsDataGridView()
                    Application.DoEvents()

                End If
            End If


        Else
            rtcmConvert(AircraftLog.Text, False)
            ' A programmatic run switches the rover log to obs_rtcm.obs when the conversion
            ' produced it.
            If My.Computer.FileSystem.FileExists(folder_path & "\obs_rtcm.obs") Then
                AircraftLog.Text = folder_path & "\obs_rtcm.obs"
            End If

        End If


        Dim obs_loc = ""

        ' Resets geotagging state, progress, map markers and coordinate buffers so results from
        ' the last run do not mix with this one.
        VerityCloud.geotagged = False
        ppp_ProgressBar.Value = 0
        geo_cnt = 0
        geoid_0 = 0
        photo_ori.Clear()
        geotg_form.geo_coords.Clear()

        is_geotagged = False
        ppp_ProgressBar.Refresh()

        total_events_lbl.Text = ""

        view_graph.Visible = False
        ' Kills a plot viewer still running from an earlier run.
        If Not Plot_Process Is Nothing Then
            If Not Plot_Process.HasExited Then
                Plot_Process.Kill()
            End If
        End If

        processing_type = "GNSS"

        cmdtext.Text = ""
        img_dist.Clear()


        'disable IMU preprocessing
        geotg_form.IMU_Button.Tag = "0"
        geotg_form.IMU_Button.Enabled = True
        VisualMapControl.ClearMakers()

        coords_geo.Clear()
        Dim base_h As Double

        base_h = 0

        isdji_missing = False
        startnumber = 0

        'clear coordinates file from IMU processing
        geotg_form.DataGridView2.Rows.Clear()
        geotg_form.IMU_Button.Tag = "0"
        OpenImageFolderButton.Enabled = False
        If Projection = "WGS84" Then
            Custom_CS = False
            is_feet = False
        End If


        geotg_form.geotag_label.Text = "Coordinate System: " & Base_station_frm.coords_label.Text
        geotg_form.geotag_lbl2.Text = "Height Reference: " & dat_name

        Try

            ' These temporary files use relative paths, so they resolve against the current
            ' working directory. Delete failures are ignored.
            If My.Computer.FileSystem.FileExists("log.ppk") Then
                Kill("log.ppk")
            End If

            If My.Computer.FileSystem.FileExists("log2.ppk") Then
                Kill("log2.ppk")
            End If


            If My.Computer.FileSystem.FileExists("events.txt") Then
                Kill("events.txt")
            End If

            If My.Computer.FileSystem.FileExists("events2.txt") Then
                Kill("events2.txt")
            End If

        Catch ex As Exception

        End Try

        Application.DoEvents()
        Update()

        ' The camera type sets the dj flag and the shutter delay field: "1" for types whose name
        ' contains the marker, "12" otherwise.
        If Camera_form.cameratype.SelectedItem.ToString.Contains("DJI") Then
            dj = True
            ShutterDelay.Text = "1"
        Else
            dj = False
            ShutterDelay.Text = "12"
        End If

        ' Only the exact text "0" is rejected here; other values are range-checked further down.
        If Camera_form.RoverHeight.Text = "0" Or Camera_form.groundheight.Text = "0" Then
            HideProcessingSpinner()

            MessageBox.Show("Please specify the antenna to camera and camera to the ground height from the settings panel.")
            Exit Sub
        End If

        If AircraftLog.Text <> "" Then
            ' The rover log is copied next to the executable as log.ppk, overwriting any older
            ' copy.
            My.Computer.FileSystem.CopyFile(AircraftLog.Text, Application.StartupPath + "\log.ppk", True)
        End If


        Dim base_cs(1) As Double
        Dim base_cs_z(0) As Double

        Dim base_cs_h_ortho As Double

        base_cs_h_ortho = 0

        ' Turns periods in the form fields into the locale separator so the later TryParse and
        ' CDbl calls, which use the current culture, read them correctly. With decimal_char ","
        ' the text "12.5" becomes "12,5".
        If decimal_char <> "." Then

            Base_station_frm.E_cs.Text = Base_station_frm.E_cs.Text.Replace(".", decimal_char)
            Base_station_frm.N_cs.Text = Base_station_frm.N_cs.Text.Replace(".", decimal_char)
            Base_station_frm.H_cs.Text = Base_station_frm.H_cs.Text.Replace(".", decimal_char)
            Base_station_frm.BaseHeight.Text = Base_station_frm.BaseHeight.Text.Replace(".", decimal_char)

            Camera_form.lever_x.Text = Camera_form.lever_x.Text.Replace(".", decimal_char)
            Camera_form.lever_y.Text = Camera_form.lever_y.Text.Replace(".", decimal_char)
            Camera_form.RoverHeight.Text = Camera_form.RoverHeight.Text.Replace(".", decimal_char)
            Camera_form.groundheight.Text = Camera_form.groundheight.Text.Replace(".", decimal_char)

            Base_station_frm.TextBox2.Text = Base_station_frm.TextBox2.Text.Replace(".", decimal_char)
            Base_station_frm.TextBox3.Text = Base_station_frm.TextBox3.Text.Replace(".", decimal_char)
            Base_station_frm.TextBox4.Text = Base_station_frm.TextBox4.Text.Replace(".", decimal_char)
            Base_station_frm.TextBox5.Text = Base_station_frm.TextBox5.Text.Replace(".", decimal_char)
            Base_station_frm.apc_text.Text = Base_station_frm.apc_text.Text.Replace(".", decimal_char)

            base_cs_h_ortho = Double.Parse(base_cs_h_ortho.ToString.Replace(".", decimal_char))
        End If

        ' Three stored geodetic values are used as they are. Otherwise easting and northing are
        ' parsed from the form. For a datum with YX format the slots swap, so easting goes to
        ' base_cs(1) and northing to base_cs(0). A failed TryParse leaves 0.
        If Not Base_station_frm.geodeticCoords Is Nothing AndAlso Base_station_frm.geodeticCoords.Length = 3 Then
            base_cs(0) = Base_station_frm.geodeticCoords(0)
            base_cs(1) = Base_station_frm.geodeticCoords(1)
            base_cs_z(0) = Base_station_frm.geodeticCoords(2)
        Else
            Dim dlunarProcessDat = DatumRegistry.GetDatumByName(Projection)
            Dim epsgIdxProc As Integer = 0
            Dim epsgIdyProc As Integer = 1
            If dlunarProcessDat IsNot Nothing AndAlso dlunarProcessDat.Format = ProjectionFormat.YX Then
                epsgIdxProc = 1
                epsgIdyProc = 0
            End If
            Double.TryParse(Base_station_frm.E_cs.Text, base_cs(epsgIdxProc))
            Double.TryParse(Base_station_frm.N_cs.Text, base_cs(epsgIdyProc))
            Double.TryParse(Base_station_frm.H_cs.Text, base_cs_z(0))
        End If

        Dim geo_wgs(2) As Double

        ' In single-receiver mode no conversion runs and geo_wgs stays all zeros, so the height
        ' added below is 0.
        If Not Base_station_frm.single_radio.Checked Then

            If Not Base_station_frm.geodeticCoords Is Nothing AndAlso Base_station_frm.geodeticCoords.Length = 3 Then
                ' GDA2020 uses the registry's proj4 string when it has one, and the built-in
                ' fallback string otherwise.
                If If(Projection, "").Contains("GDA2020") Then
                    Dim datumByName = DatumRegistry.GetDatumByName("GDA2020")
                    Dim proj4 = If(datumByName IsNot Nothing AndAlso Not String.IsNullOrEmpty(datumByName.Proj4String), datumByName.Proj4String, "+proj=longlat +ellps=GRS80 +towgs84=-0.06155,0.01087,0.04019,-0.0394924,-0.0327221,-0.0328979,9.994e-3 +no_defs")
                    geo_wgs = to_geographic(proj4, base_cs, base_cs_z)
                Else
                    geo_wgs = coords_to_wgs(base_cs(0), base_cs(1), base_cs_z(0))
                End If


            Else
                geo_wgs = coords_to_wgs(base_cs(0), base_cs(1), base_cs_z(0))
            End If

        End If

        ' A first value of -1 from the conversion marks an out-of-range base position.
        If geo_wgs(0) = -1 Then
            'this error message shouldnt happen
            HideProcessingSpinner()

            MessageBox.Show("Please check your base station coordinates. Out of bounds!")
            CS_form.Button7.Text = "APPLY"
            CS_form.Button7.Enabled = True

            Exit Sub

        End If

        Dim N_WGS, E_WGS As Double
        E_WGS = geo_wgs(0)
        N_WGS = geo_wgs(1)


        Try


            ' With implicit conversion, the height texts are compared as numbers. A value above 2
            ' is taken as millimetres entered by mistake. Non-numeric text throws and falls to the
            ' Catch.
            If (Camera_form.RoverHeight.Text > 2 Or Camera_form.groundheight.Text > 2) Then
                MessageBox.Show("Please check and correct the vertical antenna offset values from the camera settings at step 4. These values should be eneterd in meters and not mm", "Warning")
                HideProcessingSpinner()

                Exit Sub
            End If

            ' The base ellipsoidal height is the antenna height plus the APC offset plus the
            ' converted geodetic height.
            base_h = CDbl(Base_station_frm.BaseHeight.Text) + CDbl(Base_station_frm.apc_text.Text) + geo_wgs(2)
            ' The observation file is found by swapping the last four characters, so
            ' "C:\m\flight.ubx" becomes "C:\m\flight.obs". A log path shorter than four characters
            ' throws and lands in the Catch.
            If My.Computer.FileSystem.FileExists(AircraftLog.Text.Substring(0, AircraftLog.Text.Length - 4) + ".obs") Then
                ' Do nothing if file exists
            Else
                HideProcessingSpinner()
                MessageBox.Show("No .obs file was found next to the aircraft log.")
                Exit Sub
            End If

        Catch
            HideProcessingSpinner()
            MessageBox.Show("Wrong input parameters!")

            Exit Sub
        End Try


        ' Single-receiver mode passes an empty base RINEX path to the dialog.
        If Base_station_frm.single_radio.Checked Then

            base_rinex = ""

        End If

        Dim auto_open_file = AircraftLog.Text.Substring(0, AircraftLog.Text.Length - 4) + ".obs"

        Dim flightSpans As List(Of FlightSpan) = Nothing
        ' A multi-flight set is split into spans. With a base station, the user must confirm that
        ' the base data covers every flight.
        If flightSet.IsMultiFlight Then
            flightSpans = flightSet.ToFlightSpans()
            If Not Base_station_frm.single_radio.Checked Then
                If Not ConfirmBaseCoverageForFlights() Then
                    HideProcessingSpinner()
                    Exit Sub
                End If
            End If
        End If


        Dim timefilter = ""
        If time_label_gps.Text <> "" Then
            timefilter = " -ts " & t_start.ToString("yyyy/M/d HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " -te " & t_end.ToString("yyyy/M/d HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " "
        End If


        ' For geographic DMS input, minutes and seconds are added in decimal degrees. The east
        ' fields are read as TextBox4 for seconds and TextBox5 for minutes, the reverse of the
        ' north fields.
        If Custom_CS = False Then

            'Geographic 
            If Base_station_frm.DMS.Checked Then

                Dim N_min, N_sec As Double
                Double.TryParse(Base_station_frm.TextBox2.Text, N_min)
                Double.TryParse(Base_station_frm.TextBox3.Text, N_sec)

                Dim E_min, E_sec As Double

                Double.TryParse(Base_station_frm.TextBox4.Text, E_sec)
                Double.TryParse(Base_station_frm.TextBox5.Text, E_min)

                Dim E_deg As Double
                Double.TryParse(Base_station_frm.TextBox6.Text, E_deg)

                Dim N_deg As Double
                Double.TryParse(Base_station_frm.TextBox1.Text, N_deg)

                N_WGS = N_min / 60 + N_sec / 3600
                E_WGS = E_min / 60 + E_sec / 3600

                ' The sign comes from the degrees: 33°30'36" with degrees -33 gives -(0.5+0.01),
                ' so -33.51. Degrees of 0 typed as "-0" still count as negative through the text
                ' check.
                If N_deg > 0 OrElse (N_deg = 0 AndAlso Not Base_station_frm.TextBox1.Text.Trim().StartsWith("-")) Then
                    N_WGS = N_deg + N_WGS
                Else
                    N_WGS = N_deg - N_WGS
                End If
                If E_deg > 0 OrElse (E_deg = 0 AndAlso Not Base_station_frm.TextBox6.Text.Trim().StartsWith("-")) Then
                    E_WGS = E_deg + E_WGS
                Else
                    E_WGS = E_deg - E_WGS
                End If


            End If

        End If

        ' Convert.ToString uses the current culture, so the separator is changed back to a period
        ' for the solver: "45,123" becomes "45.123".
        Dim N_t, E_t, H_t As String
        N_t = Convert.ToString(N_WGS)
        E_t = Convert.ToString(E_WGS)
        H_t = Convert.ToString(base_h)


        If decimal_char <> "." Then
            N_t = N_t.Replace(decimal_char, ".")
            E_t = E_t.Replace(decimal_char, ".")
            H_t = H_t.Replace(decimal_char, ".")

        End If


        Dim base_ = ""


        ' The button stays enabled during the dialog only in single-receiver mode with a log set;
        ' every path below enables it again.
        If AircraftLog.Text <> "" And Base_station_frm.single_radio.Checked Then
            ProcessButton.Enabled = True
        Else
            ProcessButton.Enabled = False
        End If

        ' Copies def.conf from the working directory into the processing folder only if it is
        ' missing. A copy failure stops the run and enables the button again.
        If Not IO.File.Exists(IO.Path.Combine(processing_folder, "def.conf")) Then
            Try
                IO.File.Copy("def.conf", IO.Path.Combine(processing_folder, "def.conf"))
            Catch ex As Exception
                HideProcessingSpinner()
                ProcessButton.Enabled = True
                MessageBox.Show("Unable to copy configuration file to the mission folder. Please check permissions.")
                Exit Sub
            End Try
        End If

        ' Navigation candidates start with rinexNavFiles. nav.nav and nav1.nav in the mission
        ' folder are added when no time window is set or when the file overlaps it, with
        ' duplicates skipped regardless of case. If none are found, the observation path with a
        ' .nav extension is used.
        Dim discoveredNavFiles As New Rinex()
        Dim navCandidates As New List(Of String)()
        If rinexNavFiles IsNot Nothing Then
            navCandidates.AddRange(rinexNavFiles)
        End If
        ' A time window counts only when both bounds differ from DateTime.MinValue.
        Dim hasTimeWindow = t_start > DateTime.MinValue AndAlso t_end > DateTime.MinValue
        For Each navFile In {Path.Combine(folder_path, "nav.nav"), Path.Combine(folder_path, "nav1.nav")}
            If File.Exists(navFile) Then
                If Not hasTimeWindow OrElse discoveredNavFiles.NavigationFileOverlapsWindow(navFile, t_start, t_end) Then
                    If Not navCandidates.Any(Function(p) String.Equals(p, navFile, StringComparison.OrdinalIgnoreCase)) Then
                        navCandidates.Add(navFile)
                    End If
                End If
            End If
        Next
        If navCandidates.Count = 0 Then
            navCandidates.Add(Path.ChangeExtension(auto_open_file, ".nav"))
        End If
        HideProcessingSpinner()

        ' The dialog runs the bundled solver with the base position strings, event epochs,
        ' navigation files and flight spans. Using disposes it after results have been read from
        ' it.
        Using pd = New ProcessingDialog(System.IO.Path.Combine(Application.StartupPath, "bin\rnx2rtkp.exe"), preferences, t_start, t_end, eventEpochs, auto_open_file, base_rinex, navCandidates.ToArray(), N_t, E_t, H_t, flightSpans)

            ' Background optimization
            pd.EnableOptimisation(IO.Path.Combine(processing_folder, "def.conf"), folder_path, 90, IO.Path.Combine(Application.StartupPath, "def.conf"))

            Dim sp = pd.ShowDialog(Me)
            ProcessButton.Enabled = True

            ' On OK, the flight summaries are copied into a new list and the camera coordinates
            ' fill the results grid and map through extract_cameras.
            If (sp = DialogResult.OK) Then
                ShowProcessingSpinner("")


                ProcessButton.IconToggled = True

                view_graph.Visible = True
                ProcessButton.Enabled = True

                Insert.Enabled = True
                VisualMapControl.ClearMakers()

                flightReportLines = New List(Of String)(pd.FlightSummaries)

                extract_cameras(pd.CameraCoordinatesData)

                For Each column As DataGridViewColumn In DataGridView1.Columns
                    column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                Next

                OpenImageFolderButton.Enabled = True
                HideProcessingSpinner()

                Application.DoEvents()

                ' An empty coordinate result still leaves the result controls enabled; only a
                ' warning is shown.
                If pd.CameraCoordinatesData Is Nothing OrElse pd.CameraCoordinatesData.Count = 0 Then

                    MessageBox.Show("An error occurred during the extraction of processed coordinates. If this issue continues, please contact support for further assistance.", "Warning")


                End If


            ElseIf sp = DialogResult.Cancel Then
                MessageBox.Show("Processing was cancelled.")
            End If

        End Using
    End Sub


    ''' <summary>
    ''' Highlights the matching map point, preferring the first selected row over the clicked one. A
    ''' header click gives RowIndex -1, which throws and is swallowed.
    ''' </summary>
    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellClick

        Try
            Dim selectedMk = DataGridView1.Rows(e.RowIndex).Index
            If DataGridView1.SelectedRows.Count <> 0 Then
                selectedMk = DataGridView1.SelectedRows.Item(0).Index
            End If
            VisualMapControl.TriggerBlinkingPoint(selectedMk)

        Catch ex As Exception
        End Try

    End Sub

End Class
