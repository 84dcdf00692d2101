Imports System.IO
Imports System.Threading

Partial Public Class Base_station_frm
    Inherits System.Windows.Forms.Form

    Private Async Sub getcors_btn_Click(sender As Object, e As EventArgs) Handles getcors_btn.Click

        Dim starttime = Format(Form1.t_start, "yyyy-MM-dd HH:mm:ss")
        starttime.ToString()
        Dim endtime = Format(Form1.t_end, "yyyy-MM-dd HH:mm:ss")
        Dim current_time = Date.Now
        Dim time_diff = current_time.Subtract(Form1.t_end)

        If (time_diff.TotalMinutes() < 61) Then
            MessageBox.Show("CORS correction data will be available one hour after the end of flight, please try again shortly.", "Info")
            Exit Sub
        End If

        Dim selectedRowCount = CorsGridView.Rows.
            GetRowCount(DataGridViewElementStates.Selected)
        If selectedRowCount <> 1 Then
            MessageBox.Show("Please select one record to download.")
            Exit Sub
        End If

        If selectedRowCount = 1 Then
            Label1.Visible = True
            Thread.Sleep(100)
            Application.DoEvents()
            getcors_btn.Enabled = False

            Dim selectedrowindex As Integer
            selectedrowindex = CorsGridView.SelectedRows(0).Index

            Dim stationName = CorsGridView(0, selectedrowindex).Value

            Dim exportPath = Path.Combine(Form1.folder_path, "_CORS")

            Try
                ' Initialize the new CORS service and load data
                Dim corsService As New CorsService()
                Dim appPath As String = AppDomain.CurrentDomain.BaseDirectory
                Dim dataPath As String = Path.Combine(appPath, "Data")

                corsService.LoadData(Path.Combine(appPath, "Data/providers.kgu"), Path.Combine(appPath, "Data/stations.kgu"))

                Dim selectedStation = corsService.GetStation(stationName)
                Dim cor_lat = Convert.ToDouble(selectedStation.Latitude)
                Dim cor_lon = Convert.ToDouble(selectedStation.Longitude)
                Dim cor_h = Convert.ToDouble(selectedStation.Height)

                ' Download CORS data using the new service
                Dim downloadResult = Await corsService.DownloadCorsDataAsync(stationName, starttime, endtime, exportPath)
                If Not downloadResult.IsSuccess Then
                    Label1.Visible = False
                    Thread.Sleep(100)
                    Application.DoEvents()
                    getcors_btn.Enabled = True
                    Logging.Logger.Warn($"CORS download failed for station {stationName}: {downloadResult.ErrorMessage}")
                    MessageBox.Show("Failed to fetch the CORS data. The data may not be available for the requested period.", "Failed")
                    Exit Sub
                End If

                Dim rnx = New Rinex()
                Dim rinexObsFiles As New List(Of String)
                ' Get all Rinex observation files
                For Each rinexPath In downloadResult.Data
                    Dim versioninfo = rnx.GetVersionAndType(rinexPath)
                    If versioninfo IsNot Nothing AndAlso versioninfo.IsObs() Then
                        rinexObsFiles.Add(rinexPath)
                    End If
                Next

                Dim success = True
                ' More than 1 observation file found, we need to use wildcard pattern to determine the RINEX file
                If rinexObsFiles.Count > 1 Then
                    Dim fi = New FileInfo(rinexObsFiles.First())
                    Dim cors_base_wildcard = BaseStationSelectionHelper.FindWildcardPattern(rinexObsFiles.ToArray())

                    Dim base_rnx = ""
                    If Not String.IsNullOrEmpty(cors_base_wildcard) Then
                        base_rnx = cors_base_wildcard
                        Form1.base_rinex = Path.Combine(fi.Directory.ToString(), base_rnx)
                        Form1.base_rinex_files = rinexObsFiles.ToArray()
                        BaseLog.Text = Path.Combine(fi.Directory.ToString(), base_rnx)
                        Form1.BaseFilePathLabel.Text = Path.Combine(fi.Directory.ToString(), base_rnx)
                    Else
                        success = False
                    End If
                    ' If there is only one observation file, we can directly use it
                ElseIf rinexObsFiles.Count = 1 Then
                    Form1.base_rinex = rinexObsFiles.First()
                    Form1.base_rinex_files = {rinexObsFiles.First()}
                    BaseLog.Text = rinexObsFiles.First()
                End If

                If success Then
                    success = Await ParseObservationFiles(rinexObsFiles.ToArray())
                End If

                If success Then
                    getcors_btn.Enabled = True
                    Label1.Visible = False

                    enter_base_coords_chk.Checked = True
                    Form1.ProcessButton.Enabled = True

                    N_cs.Text = cor_lat
                    E_cs.Text = cor_lon
                    H_cs.Text = cor_h

                    Dim rnxnav = rnx.GetNavigationFilePaths(downloadResult.Data.ToArray(), {Form1.AircraftLog.Text})
                    If rnxnav.Count > 0 Then
                        Form1.nav_rinex = String.Join(" ", rnxnav.Select(Function(f) $"""{f}"""))
                        Form1.rinexNavFiles = rnxnav.ToArray()
                    Else
                        Form1.nav_rinex = ""
                        Form1.rinexNavFiles = Nothing
                    End If

                    MessageBox.Show("Successfully downloaded the correction data. You can now proceed with the next step.", "Success")

                    Form1.ImportBaseButton.IconToggled = True
                Else
                    getcors_btn.Enabled = True
                    Label1.Visible = False
                    MessageBox.Show("Failed to fetch the CORS data. The data may not be available for the requested period.", "Failed")
                End If

                Me.Close()

            Catch ex As Exception

                Logging.Logger.Warn($"CORS fetch failed for station {stationName}: {ex}")
                getcors_btn.Enabled = True
                Label1.Visible = False
                MessageBox.Show("Failed to fetch the CORS data. The data may not be available for the requested period.", "Failed")

            End Try

        End If

    End Sub

    Private Async Sub get_vrs_btn_Click(sender As Object, e As EventArgs) Handles get_vrs_btn.Click
        If juser_txt.Text = "" Or jpass_txt.Text = "" Then
            Exit Sub
        End If

        If j_rembox.Checked Then
            Dim objWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath + "\rem.lst", False)
            objWriter.Write(Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(juser_txt.Text + "," + jpass_txt.Text), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)))
            objWriter.Close()
        Else
            If My.Computer.FileSystem.FileExists(Application.StartupPath + "\rem.lst") Then
                Kill(Application.StartupPath + "\rem.lst")
            End If
        End If

        get_vrs_btn.Enabled = False ' the form stays responsive while the request runs: no second request meanwhile
        Dim ftpResp As Integer = Await getftp()
        get_vrs_btn.Enabled = True
        If ftpResp = 0 Then
            Label16.Visible = False
            Get_cors_btn.Enabled = True
            enter_base_coords_chk.Checked = True
            Form1.ProcessButton.Enabled = True
            BaseHeight.Text = "0"
            ' Transfer the rinex file into the base file path TextBox
            Form1.base_rinex = Form1.cors_dir + "_VRS\vrs.18o"
            Form1.rinexNavFiles = {Form1.cors_dir + "_VRS\vrs.18n", Form1.cors_dir + "_VRS\vrs.18g"}
            BaseLog.Text = """" + Form1.cors_dir + "_VRS\vrs.18o" + """"
            Dim deviceReadResult = Await ParseObservationFiles({Form1.cors_dir + "_VRS\vrs.18o"})
            If deviceReadResult = False Then
                MessageBox.Show("Failed to read the fetched observation fail")
                Get_cors_btn.Enabled = True
                Exit Sub
            End If

            ' Update the form base phase time labels, force the checkbox event to update the base phase time lables.
            rnx_hdr_projected.Checked = False
            rnx_hdr_projected.Checked = True

            Form1.base_time_labl.Text = Form1.time_label_gps.Text
            MessageBox.Show("補正データをダウンロードしたので、次のステップに進むことができます。")
            Form1.ImportBaseButton.IconToggled = True
            Me.Close()
        Else
            Get_cors_btn.Enabled = True
            Exit Sub
        End If

    End Sub

End Class
