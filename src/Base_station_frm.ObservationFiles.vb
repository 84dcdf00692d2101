' Downloads an hour-aligned window of base station observations for the station picked in the grid
' from the AllDay RTK API, extracts the zip with 7-Zip, and converts the compressed observation
' files with crx2rnx. It then picks a single base RINEX path or a wildcard pattern, finds
' navigation files, and fills the base coordinate boxes from the grid. ParseObservationFiles then
' reads the files to fill in the antenna height, the observation window and the baseline distance
' labels. Results are shared through Form1 fields (base_rinex, base_rinex_files, nav_rinex,
' rinexNavFiles, obsInterval) and its labels. firstObsRinexInfo is read only after parsing has
' run.
Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports NLog.LayoutRenderers
Imports PhotoPPK.BaseStationHelper
Imports RestSharp
Imports RestSharp.Authenticators


Partial Public Class Base_station_frm
	Private Async Sub get_alldayfile()
		Dim j_start As String
		Dim j_end As String
		Dim Date_start As String = Format(Form1.t_start, "yyyyMMdd").ToString()
		Dim Date_start_hour As Integer = Form1.t_start.Hour
		Dim Date_end As String = Format(Form1.t_end, "yyyyMMdd").ToString()

		' The times are cut down to the whole hour and labelled UTC without conversion. For
		' example, 10:37 to 11:05 becomes 10:00 to 12:00, because the end gets one extra hour.
		Dim startObservation = New DateTime(Form1.t_start.Year, Form1.t_start.Month, Form1.t_start.Day, Form1.t_start.Hour, 0, 0, DateTimeKind.Utc)
		Dim endObservation = New DateTime(Form1.t_end.Year, Form1.t_end.Month, Form1.t_end.Day, Form1.t_end.Hour, 0, 0, DateTimeKind.Utc)
		endObservation = endObservation.AddHours(1)
		Dim dif = endObservation - startObservation
		' The window is at least two hours long. For example, 10:37 to 10:50 gives 10:00 to 11:00,
		' which is widened to 10:00 to 12:00.
		If dif.TotalHours < 2 Then
			endObservation = startObservation.AddHours(2)
		End If

		j_start = Format(startObservation, "yyyy-MM-dd HH:mm:ss")
		j_end = Format(endObservation, "yyyy-MM-dd HH:mm:ss")

		Dim NumSelectedRows = Allday_gridview.Rows.GetRowCount(DataGridViewElementStates.Selected)

		' Exactly one grid row must be selected. Zero or several rows stop here before the button
		' is disabled.
		If Not NumSelectedRows = 1 Then
			MessageBox.Show("Please select one record to download.")
			Return
		End If
		If NumSelectedRows = 1 Then
			Label1.Visible = True
			' The short sleep and DoEvents let Label1 repaint before the blocking download and
			' extraction run on the UI thread.
			System.Threading.Thread.Sleep(100)
			Application.DoEvents()

			' Clearing the previous base results stops a failed run from leaving the old station's
			' paths in place.
			Form1.base_rinex = ""
			Form1.rinexNavFiles = Nothing

			download_allday.Enabled = False

			Dim rowIndex = Allday_gridview.SelectedRows(0).Index
			' Grid column 0 holds the station id, and columns 1 to 3 hold the coordinates later
			' shown in N_cs, E_cs and H_cs.
			Dim stationid As String = Allday_gridview(0, rowIndex).Value
			Dim basely As Double = Allday_gridview(1, rowIndex).Value
			Dim basex As Double = Allday_gridview(2, rowIndex).Value
			Dim baseh As Double = Allday_gridview(3, rowIndex).Value

			Dim apiBaseUrl = My.Settings.AllDayRtkApi & "/Get.Files"

			Try
				'Download the Allday zip file and copy the rinex files to the CORS folder
				' Create a new instance of ProcessStartInfo with the 7zip command and options
				Dim psi As New ProcessStartInfo
				psi.FileName = Application.StartupPath & "\bin\7z.exe"
				psi.WindowStyle = ProcessWindowStyle.Hidden

				'Delete existing files in the _AlldayRTK folder
				If Not My.Computer.FileSystem.DirectoryExists(Form1.cors_dir & "_AlldayRTK") Then
					Directory.CreateDirectory(Form1.cors_dir & "_AlldayRTK")
				Else
					Dim directory As New IO.DirectoryInfo(Form1.cors_dir & "_AlldayRTK")
					For Each file As String In directory.GetFiles("*.*").Select(Function(f) f.FullName).ToArray()
						Kill(file)
					Next
				End If

				' If the Hourly request returns False, the Daily product is requested for the same
				' station and window.
				If Not DownloadAllDayFile(apiBaseUrl, Form1.cors_dir & "_AlldayRTK\cors.zip", "Hourly", stationid, j_start, j_end) Then
					DownloadAllDayFile(apiBaseUrl, Form1.cors_dir & "_AlldayRTK\cors.zip", "Daily", stationid, j_start, j_end)
				End If

				'Extract the main zip file
				psi.Arguments = "e """ & Form1.cors_dir & "_AlldayRTK\cors.zip"" -o""" & Form1.cors_dir & "_AlldayRTK"""
				' The "e" command extracts without subfolders into _AlldayRTK, and WaitForExit
				' blocks until 7-Zip finishes.
				Dim Prc = Process.Start(psi)
				Prc.WaitForExit()

				'Go through each file converting the .crx to .rnx
				Dim di As New IO.DirectoryInfo(Form1.cors_dir & "_AlldayRTK")
				' This matches names whose extension ends in D, the compressed observation form.
				' If none are found, the method re-enables the button and ends.
				Dim aryFi As IO.FileInfo() = di.GetFiles("*.*D")

				If aryFi.Count = 0 Then
					MessageBox.Show("There is no observation file in the selected station.", "Warning")
					download_allday.Enabled = True
					Return
				End If

				For Each fi As IO.FileInfo In aryFi
					' The path is quoted so that folders with spaces reach crx2rnx as one
					' argument.
					RunExternalTool("bin\crx2rnx.exe", String.Format("""{0}""", fi.FullName))
				Next

				'Find the converted files
				Dim y As String = Form1.t_start.ToString("yy")

				' This takes every file now in the folder, including cors.zip, the compressed
				' originals and the converted output.
				Dim fileQuery = From file In di.GetFiles("*.*")

				Dim Files As List(Of String) = fileQuery.Select(Function(f) f.FullName).ToList()
				Dim rinex As New Rinex
				Dim validBaseStation As Boolean = True

				Dim wildcardPattern As String
				' With several files, FindWildcardPattern supplies one pattern joined to the
				' folder, and an empty pattern marks the station invalid. With one file, that file
				' is used directly. With none, base_rinex stays empty.
				If Files.Count > 1 Then
					' Find the wildcard pattern
					Dim input As New FileInfo(Files.First)
					wildcardPattern = BaseStationSelectionHelper.FindWildcardPattern(Files.ToArray)
					Dim ecode As String = ""
					If Not String.IsNullOrEmpty(wildcardPattern) Then
						ecode = wildcardPattern
						Form1.base_rinex = IO.Path.Combine(input.Directory.ToString(), ecode)
						Form1.base_rinex_files = Files.ToArray
						Me.BaseLog.Text = IO.Path.Combine(input.Directory.ToString(), ecode)
					Else
						validBaseStation = False
					End If
				ElseIf Files.Count > 0 Then
					Form1.base_rinex = Files.First
					Form1.base_rinex_files = {Files.First}
					Me.BaseLog.Text = Files.First
				End If

				Dim navFiles As New List(Of String)
				If validBaseStation Then
					' Navigation files are chosen from the downloaded files together with the
					' aircraft log path.
					navFiles = rinex.GetNavigationFilePaths(Files.ToArray, {Form1.AircraftLog.Text})
					If navFiles.Count > 0 Then
						' The paths are stored as one space-separated string of quoted paths for
						' command-line use.
						Form1.nav_rinex = String.Join(" ", navFiles.Select(Function(f) """" & f & """"))
						Form1.rinexNavFiles = navFiles.ToArray
					End If
				End If

				Label1.Visible = False
				enter_base_coords_chk.Checked = True
				Form1.ProcessButton.Enabled = True

				N_cs.Text = basely
				E_cs.Text = basex
				H_cs.Text = baseh
				' BaseHeight starts at 0 and is overwritten by the antenna height inside
				' ParseObservationFiles.
				BaseHeight.Text = "0"

				Form1.base_time_labl.Text = Form1.time_label_gps.Text
				Form1.ImportBaseButton.IconToggled = True

				Dim isValid As Boolean
				If validBaseStation Then
					' An invalid station skips parsing and is treated as a failed download.
					isValid = Await ParseObservationFiles(Files.ToArray())
				Else
					isValid = False
				End If


				If isValid Then
					' On success, rnx_header_wgs receives the header info from the first
					' observation file before the form closes.
					rnx_header_wgs(firstObsRinexInfo)

					MessageBox.Show("Successfully downloaded the correction data. You can now proceed with the next step.", "Success")

					Me.Close()
				Else
					getcors_btn.Enabled = True
					Label1.Visible = False
					download_allday.Enabled = True
					MessageBox.Show("Failed to downloaded the correction data. Please try again later.", "Error")
				End If
			Catch ex As Exception
				Logging.Logger.Error(ex, "An error occured downloading AllDayRTK data")
				download_allday.Enabled = True
				MessageBox.Show("Failed to downloaded the correction data. Please try again later.", "Error")
			End Try
		End If
		' This runs after every path through the Try, including success after Close.
		download_allday.Enabled = True
	End Sub
	Public Async Sub UpdateCSChangeButtonPosition()
		' Wait for the next frame
		Await Task.Delay(100)

		' Calculate the new LocationX based on desired spacing
		Dim spacing As Integer = 10
		' The button sits 10 pixels right of the label. The delay above lets the label's width
		' settle first.
		Dim newLocationX As Integer = coord_label_base_station.Location.X + coord_label_base_station.Width + spacing

		' Apply the new location
		Me.base_station_cs_change_button.Location = New Point(newLocationX, Me.base_station_cs_change_button.Location.Y)
	End Sub
	Private Async Sub TabControl1_SelectedIndexChanged(sender As Object, ByVal e As EventArgs) Handles TabControl1.SelectedIndexChanged
		' Tabs are compared by TabIndex, so the station list loads only when the selected tab's
		' TabIndex equals TabPage1's.
		If TabControl1.SelectedTab.TabIndex = TabPage1.TabIndex Then
			Await get_cors_stations_async
		End If
	End Sub

#Region "Parse Observation Files"
	' A custom object to store the lowest/highest observation interval for warning the user
	Private Async Function ParseObservationFiles(files As String()) As Task(Of Boolean)

		' The custom object for passing around
		Dim params = New BaseStationParseParams With {
			.files = files,
			.rinex = New Rinex,
			.nav = False,
			.multipleCRS = False,
			.start = DateTime.MaxValue,
			.end = DateTime.MinValue,
			.minimumObservationInterval = 1000
		}

		Me.Cursor = Cursors.WaitCursor
		Application.DoEvents()

		Try
			'Read the file and find the lowest/highest time
			Dim antennaHeight As Double = 0

			' Parsing runs on a worker thread. The UI fields below are updated only after the task
			' completes.
			Await Task.Run(Sub() ParseObservationFilesHelper(files, params, antennaHeight))

			BaseHeight.Text = antennaHeight

			If params.nav Then
				find_apc()
			End If
			' Check the times are current
			If params.start = DateTime.MaxValue OrElse
				params.end = DateTime.MinValue Then
				Form1.base_time_labl.Text = "Unknown"
			Else
				Form1.base_time_labl.Text = (params.start.ToLocalTime).ToString("yyyy.M.d HH:mm") & " to " &
				(params.end.ToLocalTime).ToString("yyyy.M.d HH:mm")
			End If

			If firstObsRinexInfo IsNot Nothing AndAlso
				firstObsRinexInfo.PositionXYZ.HasValue Then
				' The ECEF position is converted with the WGS84 semi-major axis and flattening.
				' Elements 1 and 0 of the result are passed to GetDistanceRange in that order.
				Dim ArParameters = Form1.from_ecef(firstObsRinexInfo.PositionXYZ.Value.X,
					firstObsRinexInfo.PositionXYZ.Value.Y, firstObsRinexInfo.PositionXYZ.Value.Z, 6378137, 0.0033528106647474805)
				Dim distanceRange = Form1.GetDistanceRange(ArParameters(1), ArParameters(0))
				' A spread of one unit or more shows both ends, so 12.34 and 14.0 give "12.3 - 14
				' km". Otherwise only the maximum is shown.
				If distanceRange.Item2 - distanceRange.Item1 >= 1 Then
					Form1.BaselineDistanceDescriptionLabel.Text = $"{Math.Round(distanceRange.Item1, 1)} - {Math.Round(distanceRange.Item2, 1)} {IIf(Form1.isUS, "mi", "km")}"
				Else
					Form1.BaselineDistanceDescriptionLabel.Text = $"{Math.Round(distanceRange.Item2, 1)} {IIf(Form1.isUS, "mi", "km")}"
				End If

				' Only the maximum distance is tested, in miles or kilometres according to isUS.
				' For example, 25 gives the long-baseline warning and 31 gives the very-long
				' warning.
				If distanceRange.Item2 > 30 Then
					Form1.BaselineDistanceWarningLabel.Visible = True
					Form1.BaselineDistanceWarningLabel.Text = "Warning: Very long baseline – accuracy degradation likely"
				ElseIf distanceRange.Item2 > 20 Then
					Form1.BaselineDistanceWarningLabel.Visible = True
					Form1.BaselineDistanceWarningLabel.Text = "Warning: Long baseline – accuracy may be reduced"
				Else
					Form1.BaselineDistanceWarningLabel.Visible = False
				End If
			Else
				Form1.BaselineDistanceDescriptionLabel.Text = "-"
				Form1.BaselineDistanceWarningLabel.Visible = False
			End If

		Catch ex As Exception
			' Any parse or UI failure restores the cursor and reports failure without showing a
			' message.
			Me.Cursor = Cursors.Default
			Logging.Logger.Error(ex, "An exception occurred while parsing the observation files")
			Return False
		End Try

		' The observation interval greater than 1 test
		If params.minimumObservationInterval > 1 Then
			' obsInterval is set only when the smallest interval is above 1 second. For example, 5
			' seconds shows the warning and 1 second leaves it hidden.
			Form1.obsInterval = params.minimumObservationInterval
			Form1.ObsIntervalWarningLabel.Text = $"Warning: Observation interval of {params.minimumObservationInterval} sec > 1 sec recommendation"
			Form1.ObsIntervalWarningLabel.Visible = True
		End If

		' Test the start/end dates
		If params.start = DateTime.MaxValue OrElse
			params.end = DateTime.MinValue Then
			Me.Cursor = Cursors.Default
			Logging.Logger.Warn($"Could not read an observation window from the base files: {String.Join(", ", params.files)}")
			MessageBox.Show("The start and stop times could not be read from the base station rinex files. The files may be incomplete - please check them and try again.",
					"Base station data")
			Return False
		End If

		' Draw the chart with the observation duration (start and end position)
		draw_graph(params.start, params.end)

		' Check to see if the base station start/end covers the flight time
		If Form1.t_start > params.end OrElse
				Form1.t_end < params.start Then
			Me.Cursor = Cursors.Default
			Dim baseStr = params.start.ToLocalTime.ToString("yyyy.M.d HH:mm") & " to " & params.end.ToLocalTime.ToString("yyyy.M.d HH:mm")
			Dim missionStr = Form1.t_start.ToLocalTime.ToString("yyyy.M.d HH:mm") & " to " & Form1.t_end.ToLocalTime.ToString("yyyy.M.d HH:mm")
			MessageBox.Show($"The base station rinex files cover {baseStr}, which does not cover this mission ({missionStr}).",
				"Base station data")
			Return False
		End If

		Me.Cursor = Cursors.Default

		Return True
	End Function
#End Region

End Class
