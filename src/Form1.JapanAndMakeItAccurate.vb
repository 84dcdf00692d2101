' Holds geodetic helpers and the cloud processing workflow for the main form. to_global maps local
' survey coordinates through fitted planar and height models and then to geographic. japan_geoid
' gets a geoid value from a batch script in the geoids folder, keeps it in geoid_0, and re-queries
' only every 20th call as counted by geo_cnt. process_makeitaccurate resets form state, including
' geo_cnt and geoid_0, then starts MakeItAccurate on a background thread. MakeItAccurate creates a
' server job, uploads the aircraft log, polls getJobStatus until the job ends, and loads the
' resulting positions onto the UI thread. rtcmConvert runs convbin to turn a raw RTCM3 file into
' RINEX files.
Imports DotSpatial.Projections
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Collections
Imports Newtonsoft.Json.Linq

Imports System.Security.Cryptography
Imports MathNet.Numerics.LinearAlgebra
Imports System.Text.RegularExpressions
Imports System.Management
Imports RestSharp

Imports System.Security
Imports DotSpatial.Data
Imports System.Drawing.Text
Imports System.Runtime
Imports System.Web.UI
Imports WpfApp2

Imports Newtonsoft.Json

Imports System.Drawing.Drawing2D

Imports DotSpatial.Projections.Transforms
Imports System.Drawing.Printing
Imports System.Math
Imports System.ComponentModel.ByteConverter

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ' === PREFERENCES (Centralized) ===
    Private Const PreferencesFileName As String = "preferences.json"

    ''' <summary>
    ''' Kept at form level so japan_geoid can start, wait on, kill and dispose the batch run;
    ''' WithEvents lets handlers attach to its events.
    ''' </summary>
    Private WithEvents JProcess As Process

    ''' <summary>
    ''' Overwrites the caller's xy with the global planar coordinates, in metres, before passing it
    ''' to to_geographic, so xy no longer holds the input afterwards. The third element of the
    ''' returned array is the fitted height, not the height to_geographic computed.
    ''' </summary>
    Private Function to_global(xy() As Double, z() As Double)
        ' Builds the design rows of a six-parameter affine model on shifted coordinates: x' = a·dx
        ' + b·dy + c and y' = d·dx + e·dy + f. X_L_G must therefore be a 6×1 column, and the 2×1
        ' product holds x at (0,0) and y at (1,0).
        Dim mat1 = Matrix(Of Double).Build.DenseOfArray(New Double(,) {
                    {xy(0) - xshift, xy(1) - yshift, 1, 0, 0, 0},
                    {0, 0, 0, xy(0) - xshift, xy(1) - yshift, 1}
                })
        Dim pos = mat1 * X_L_G

        ' The height model is a plane a·dx + b·dy + c over the same shifted coordinates, so Z_L_G
        ' must be 3×1; the resulting offset is added to z(0).
        Dim mat2 = Matrix(Of Double).Build.DenseOfArray(New Double(,) {
                    {xy(0) - xshift, xy(1) - yshift, 1}
                })
        Dim pos2 = mat2 * Z_L_G

        ' The shift is added back before any unit conversion, so the shifts and both fits are all
        ' expressed in the input unit.
        xy(0) = pos.Item(0, 0) + xshift
        xy(1) = pos.Item(1, 0) + yshift
        ' Converts international feet to metres, e.g. 1000 ft becomes 304.8 m.
        If is_feet Then
            xy(0) = xy(0) * 0.3048
            xy(1) = xy(1) * 0.3048
        End If

        Dim z_height = pos2.item(0, 0) + z(0)
        If is_feet Then
            z_height = z_height * 0.3048
        End If

        ' Rounds to millimetres with ties away from zero rather than to even.
        z_height = Math.Round(z_height, 3, MidpointRounding.AwayFromZero)
        ' to_geographic receives the original z array, and the height it returns is then replaced
        ' with the corrected height.
        Dim lla As Double() = to_geographic(lcs_proj, xy, z)
        lla(2) = z_height
        Return lla
    End Function

    Private Sub open_folder_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Returns z minus the geoid value when type is "geoid", and z plus it for any other type. The
    ''' geoid value is refreshed only on some calls, so consecutive points in a run share the last
    ''' value fetched.
    ''' </summary>
    Function japan_geoid(dat As String, lt As Double, lg As Double, z As Double, type As String)
        Dim fileName As String = My.Application.Info.DirectoryPath + "\geoids\" + dat + ".asc"
        Dim fileName2 As String = Application.StartupPath + "\geoids"
        Dim geoid As Double = 0.0
        Dim num As Double
        Dim dlng, dlat As String
        Dim startimgupdate As Boolean = False
        ' Running the external script is slow, so it runs only when geo_cnt is a multiple of 20
        ' (calls 0, 20, 40 and so on). The calls in between reuse geoid_0. Because
        ' process_makeitaccurate resets geo_cnt to 0, the first call in each run always queries.
        If Me.geo_cnt Mod 20 = 0 Then
            startimgupdate = True
        Else
            startimgupdate = False
        End If
        If startimgupdate = True Then
            ' i.dat is overwritten on every query and holds the single point written below.
            ' Encoding.Default is the system ANSI code page.
            Dim sw1 As New System.IO.StreamWriter(fileName2 + "\i.dat", False, System.Text.Encoding.Default)
            Dim dmy As Double
            ' Packs decimal degrees as degrees, two-digit minutes and then seconds. For lg =
            ' 139.5125 the minutes are 0.5125 × 60 = 30.75, so num = 30 and the seconds are 0.75 ×
            ' 60 = 45, giving "1393045". Minutes or seconds below 10 get a leading zero, so 5
            ' becomes "05".
            dmy = (lg - Int(lg)) * 60
            num = Int(dmy)
            If num < 10 Then
                dlng = Convert.ToString(num)
                dlng = "0" + dlng
            Else
                dlng = Convert.ToString(num)
            End If
            Dim sec As Double
            sec = (dmy - num) * 60
            ' FormatNumber rounds the seconds to four decimals; the resulting string is converted
            ' back to Double, so trailing zeros are dropped when it is turned back into text.
            sec = FormatNumber(sec, 4)
            If (sec < 10) Then
                dlat = Convert.ToString(sec)
                dlat = "0" + dlat
            Else
                dlat = Convert.ToString(sec)
            End If
            Dim Str_lng As String
            Str_lng = Convert.ToString(Int(lg)) + dlng + dlat
            ' Clears the two buffers so they can be reused for the latitude, which goes through
            ' the same packing.
            dlng = "" : dlat = ""
            dmy = (lt - Int(lt)) * 60
            num = Int(dmy)
            If (num < 10) Then
                dlng = Convert.ToString(num)
                dlng = "0" + dlng
            Else
                dlng = Convert.ToString(num)
            End If
            sec = (dmy - num) * 60
            sec = FormatNumber(sec, 4)
            If (sec < 10) Then
                dlat = Convert.ToString(sec)
                dlat = "0" + dlat
            Else
                dlat = Convert.ToString(sec)
            End If
            Dim Str_lat As String
            Str_lat = Convert.ToString(Int(lt)) + dlng + dlat
            ' Writes latitude before longitude after a fixed prefix.
            sw1.WriteLine(" 0             test-0    " + Str_lat + "   " + Str_lng)
            sw1.Close()
            ' Runs gs.bat inside the geoids folder with a hidden window; the code then expects
            ' o.csv there.
            Dim srt As New ProcessStartInfo
            srt.WorkingDirectory = fileName2
            srt.FileName = "gs.bat"
            srt.WindowStyle = ProcessWindowStyle.Hidden

            JProcess = Process.Start(srt)
            If JProcess.HasExited = False And JProcess IsNot Nothing Then
                ' Blocks the calling thread until the script exits, so o.csv is read only after
                ' the script has finished writing it.
                JProcess.WaitForExit()
            End If
            If JProcess.HasExited = False Then
                JProcess.Kill()
            End If
            JProcess.Dispose()

            ' In each non-empty line, runs of spaces are collapsed to one and the line is split on
            ' spaces; index 5 is parsed as the geoid value. Every non-empty line overwrites the
            ' value, so the last one wins. A field that fails to parse gives 0.
            Dim lines() As String = IO.File.ReadAllLines(fileName2 + "\o.csv")

            For i As Integer = 0 To lines.Length - 1
                Dim line As String = lines(i)

                If line <> "" Then
                    Do Until InStr(line, "  ") = 0
                        line = Replace(line, "  ", " ")
                    Loop

                    Dim wd() As String = line.Split(" ")
                    ' Double.TryParse uses the current culture, so the point is swapped for the
                    ' local decimal character first.
                    If decimal_char <> "." Then wd(5) = wd(5).Replace(".", decimal_char)
                    Dim ds As Double = 0
                    Double.TryParse(wd(5), ds)
                    geoid = ds
                    geoid_0 = ds
                End If
            Next
        End If
        ' Example: with z = 50.0 and geoid_0 = 36.7, the "geoid" type gives 13.3, and any other
        ' type gives 86.7.
        If type = "geoid" Then
            geoid = z - geoid_0
        Else
            geoid = z + geoid_0
        End If
        ' Counted on every call, including the ones that reuse the cached value, so that the
        ' refresh happens every 20 points.
        geo_cnt += 1
        Return geoid

    End Function

    Private Sub HelpCentreButton_Click(sender As Object, e As EventArgs) Handles HelpCentreButton.Click
        ShowHelpForm()
    End Sub

    Private Sub MissionDurationWarningLabel_Click(sender As Object, e As EventArgs) Handles MissionDurationWarningLabel.Click
        Dim missionDurationInSeconds As Integer = 0

        ' If either timestamp still equals Nothing, the duration stays 0 and the short-mission
        ' message is shown.
        If t_start <> Nothing AndAlso t_end <> Nothing Then
            missionDurationInSeconds = CInt((t_end - t_start).TotalSeconds)
        End If

        Dim msg As String = ""

        ' Durations under 600 s show the first text and 600–899 s show the second; for example 720
        ' s shows the second. At 900 s or more, msg stays empty.
        If missionDurationInSeconds < 600 Then
            msg = "The mission duration was less then 10 minutes. We recommend a minimum of 15 minutes where practical. Missions shorter than the recommended duration minutes may lead to unstable fixes or incomplete ambiguity resolution."
        ElseIf missionDurationInSeconds < 900 Then
            msg = "We recommend a minimum of 15 minutes where practical. Longer durations provide more data for convergence and error mitigation, especially useful in marginal satellite visibility or challenging environments."
        End If

        MessageBox.Show(msg)

    End Sub

    Private Sub ObsIntervalWarningLabel_Click(sender As Object, e As EventArgs) Handles ObsIntervalWarningLabel.Click
        MessageBox.Show(
            "A 1-second interval is recommended for optimal post-processing results. Shorter intervals capture more granular phase and signal data, enhancing solution precision, especially critical for fast-moving platforms like drones.")
    End Sub

    ''' <summary>
    ''' Opens the activation dialog modally; the licence is re-read and applied only when activation
    ''' reports success and info is returned.
    ''' </summary>
    Private Sub RenewLicenceLabel_Click(sender As Object, e As EventArgs) Handles RenewLicenceLabel.Click
        Activation.ShowDialog()

        If Activation.WasActivationSuccessful Then
            Dim licenceSvc = New LicenceService()
            Dim licenceInfo = licenceSvc.GetLicenceInfo()

            If licenceInfo IsNot Nothing Then
                SetLicenceInfo(licenceInfo, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Computed from Math.Exp; the result overflows to infinity once |x| exceeds about 709.
    ''' </summary>
    Public Function sinh(ByVal x As Double)
        sinh = 0.5 * (Math.Exp(x) - Math.Exp(-x))
    End Function

    Public Function cosh(ByVal x As Double)
        cosh = 0.5 * (Math.Exp(x) + Math.Exp(-x))
    End Function

    ''' <summary>
    ''' Valid for |x| &lt; 1; for example x = 0.5 gives 0.5·ln 3 ≈ 0.5493. At x = 1 the quotient
    ''' divides by zero.
    ''' </summary>
    Public Function arctanh(ByVal x As Double)
        arctanh = 0.5 * Math.Log((1.0 + x) / (1.0 - x))
    End Function

    ''' <summary>
    ''' The Using block disposes the dialog afterwards. Existing preferences pre-fill it, and only
    ''' OK writes the file and replaces Me.preferences. Cancel leaves both the file and the
    ''' in-memory copy unchanged.
    ''' </summary>
    Private Sub PreferencesButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreferencesButton.Click

        Using prefsForm As New PreferencesForm()

            Dim preferencesPath As String = Path.Combine(Application.StartupPath, PreferencesFileName)

            ' Optional: Load existing preferences to pre-populate the form
            If File.Exists(preferencesPath) Then
                Dim existingPreferences As PreferencesData = PreferencesForm.LoadFromFile(preferencesPath)
                prefsForm.LoadPreferences(existingPreferences)
            End If

            If prefsForm.ShowDialog() = DialogResult.OK Then
                ' Save preferences
                PreferencesForm.SaveToFile(prefsForm.Preferences, preferencesPath)
                Me.preferences = prefsForm.Preferences
            End If
        End Using
    End Sub

    Sub to_jgd()
        ' Derives series constants from the equatorial radius and inverse flattening. n = 0.5/(rf
        ' − 0.5) equals f/(2 − f), which is about 0.0016792 here. B0 and the other values are
        ' scaled from n.
        Dim re As Integer = 6378137
        Dim rf As Double = 298.257222101
        Dim m0 As Double = 0.9999
        Dim n As Double = 0.5 / (rf - 0.5)
        Dim BI As Double = 1.5 * n
        Dim B0 As Double = 0.5 * re / (1.0 + n)
        Dim n2 As Double = n * n
        Dim t As Double = 2 * Math.Sqrt(n) / (1.0 + n)
        Dim a2 As Double = n2 / 4.0
        Dim a4 As Double = n2 * n2 / 64.0
        Dim lat_rad As Double
        Dim lng_rad As Double
        Dim r_x As Double
        Dim r_y As Double
        Dim WR_geoid As Integer = 5 '次数
        Dim n_max As Integer = 2 * WR_geoid
        Dim Bc_ As Double = 1
        ' alp has indexes 0..5 and beta has indexes 0..10. The loop fills alp(1..5) and
        ' beta(6..10), leaving the other slots at 0.
        Dim alp(WR_geoid) As Double
        Dim beta(n_max) As Double
        For ai = 1 To WR_geoid
            ' alp(ai) = 1.5n/ai − n, so alp(1) = 0.5n, alp(2) = −0.25n and alp(3) = −0.5n. Bc_
            ' accumulates their product.
            alp(ai) = BI / ai - n
            Bc_ *= alp(ai)
            beta(ai + WR_geoid) = BI / (ai + WR_geoid) - n
        Next

        Dim name As String 'グリッド名
        Dim dc As String 't系
        Dim nc As String 'N系

        Dim dt As String  'トテール系を入れる
        Dim dn As String  'N系
        Dim dc_tmp As Double() = {0, 33, 33, 36, 33, 36, 36, 36, 36, 36, 40, 44, 44, 44, 26,
                                  26, 26, 26, 20, 26}
        Dim nc_tmp As Double() = {0, 7770, 7860, 7930, 8010, 8060, 8160, 8230, 8310, 8390, 8450,
                                  8415, 8535, 8655, 8520, 7650, 7440, 7860, 8160, 9240}


    End Sub

    ''' <summary>
    ''' Converts an RTCM3 raw file from the rover receiver to RINEX observation and navigation files
    ''' saved beside it.
    ''' </summary>
    ''' <param name="rawFile">The raw file to convert.</param>
    Public Function rtcmConvert(rawFile As String) As Boolean
        Try
            ' Stamps the raw file 30 s before the time converted from gpsWeek and
            ' gpsSecondsOfWeek. A failure here is only logged and does not stop the conversion.
            Dim utcTime = Helper.GpsToUtc(gpsWeek, gpsSecondsOfWeek).AddSeconds(-30)
            Try
                File.SetCreationTimeUtc(rawFile, utcTime)
                File.SetLastWriteTime(rawFile, utcTime)
            Catch ex As Exception
                Logging.Logger.Warn(ex, "Unable to set file timestamps on raw file, continuing with conversion")
            End Try

            ' The outputs sit beside the input and share its base name; for example D:\d\rover.bin
            ' produces D:\d\rover.obs and D:\d\rover.nav.
            Dim baseName = Path.GetFileNameWithoutExtension(rawFile)
            Dim outputFile = Path.Combine(Path.GetDirectoryName(rawFile), baseName & ".obs")
            Dim navFile = Path.Combine(Path.GetDirectoryName(rawFile), baseName & ".nav")

            Dim exePath = Path.Combine(Application.StartupPath, "bin", "convbin.exe")

            ' Reads RTCM3 input and writes RINEX 3.03. Each path is quoted so that folders with
            ' spaces survive.
            Dim arguments = $"-r rtcm3 -v 3.03 -od -os -oi -ot -ol ""{rawFile}"" -n ""{navFile}"" -o ""{outputFile}"""
            Dim convProcessInfo As New ProcessStartInfo(exePath, arguments) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }

            Using convBinRunner As New Process()
                convBinRunner.StartInfo = convProcessInfo
                convBinRunner.Start()
                ' Both redirected streams are drained asynchronously so the child cannot stall on
                ' a full pipe. No handlers are attached, so the lines are discarded.
                convBinRunner.BeginOutputReadLine()
                convBinRunner.BeginErrorReadLine()
                convBinRunner.WaitForExit()
            End Using

            ' Polls for up to 10 × 500 ms = 5 s for the observation file to appear. Only the .obs
            ' file decides success; the .nav file is not checked.
            Dim waitCount As Integer = 0
            While Not File.Exists(outputFile) AndAlso waitCount < 10
                Thread.Sleep(500)
                waitCount += 1
            End While

            If Not File.Exists(outputFile) Then
                Logging.Logger.Error($"rtcmConvert: convbin ran but did not produce output file: {outputFile}")
                Return False
            End If

            Return True
        Catch ex As Exception
            Logging.Logger.Error(ex, "An error occurred during rtcmConvert")
            ' Every exception returns False. Only a COM exception or a group-policy message also
            ' shows the dialog.
            If ex.Message.Contains("blocked by group policy") OrElse TypeOf ex Is System.Runtime.InteropServices.COMException Then
                MessageBox.Show("The binary conversion tool could not be launched because it is blocked by your organisation's group policy. Please contact your IT administrator to whitelist the application, or try running the software as administrator.",
                                "Blocked by Group Policy",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End If
        End Try

        Return False
    End Function

    Private Sub BaselineDistanceWarningLabel_Click(sender As Object, e As EventArgs) Handles BaselineDistanceWarningLabel.Click
        MessageBox.Show(
            "Baseline distance affects positioning accuracy:" & vbCrLf & vbCrLf &
            "0–10 km (Short): Highest accuracy, minimal atmospheric error, fast fixes." & vbCrLf &
            "10–30 km (Medium): Accuracy remains good, but atmospheric delays may reduce precision slightly." & vbCrLf &
            "30+ km (Long): Fix quality can degrade; slower or float solutions more likely due to orbit/clock errors.")
    End Sub

    Private Sub UpdateAvailableRoundedButton_Click(sender As Object, e As EventArgs) Handles UpdateAvailableRoundedButton.Click
        ShowHelpForm()
    End Sub

    Sub process_makeitaccurate()
        ' Switching the box off and back on raises its CheckedChanged twice, rerunning whatever
        ' reacts to it while leaving it checked.
        If Base_station_frm.rnx_hdr_projected.Checked = True Then
            Base_station_frm.rnx_hdr_projected.Checked = False
            Base_station_frm.rnx_hdr_projected.Checked = True
        End If

        VerityCloud.geotagged = False

        ppp_ProgressBar.Value = 0
        ' Resets the geoid cache so that the first japan_geoid call of this run queries the
        ' script.
        Me.geo_cnt = 0
        Me.geoid_0 = 0.0
        photo_ori.Clear()
        is_geotagged = False
        ppp_ProgressBar.Refresh()
        total_events_lbl.Text = ""
        view_graph.Visible = False


        If Plot_Process IsNot Nothing Then
            If Plot_Process.HasExited = False Then
                Plot_Process.Kill()
            End If
        End If

        processing_type = "GNSS"

        cmdtext.Text = ""

        img_dist.Clear()
        geotg_form.IMU_Button.Tag = "0"
        geotg_form.IMU_Button.Enabled = True
        VisualMapControl.ClearMakers()
        Me.coords_geo.Clear()

        isdji_missing = False
        Me.dj = False

        startnumber = 0
        geotg_form.DataGridView2.Rows.Clear()
        geotg_form.IMU_Button.Tag = "0"
        Me.OpenImageFolderButton.Enabled = False
        ' For plain WGS84 the custom-system and feet flags are cleared, so no feet-to-metre
        ' scaling applies.
        If Form1.Projection = "WGS84" Then
            Form1.Custom_CS = False
            Form1.is_feet = False
        End If

        geotg_form.geotag_label.Text = "Coordinate System: " + Base_station_frm.coords_label.Text
        geotg_form.geotag_lbl2.Text = "Height Reference: " + Form1.dat_name


        ' Deletes an earlier result so that a stale PPK_Out.pos cannot be read as this run's
        ' output.
        If (My.Computer.FileSystem.FileExists(IO.Path.Combine(folder_path, "_processing", "PPK_Out.pos"))) Then
            Kill(IO.Path.Combine(folder_path, "_processing", "PPK_Out.pos"))
        End If
        Me.dj = True
        ShutterDelay.Text = "1"
        ppp_ProgressBar.Value = 0
        ProcessingPictureBox.Show()
        ppp_ProgressBar.Visible = False
        ppp_ProgressBar.Value = 0

        Try
            status.Visible = True
            status.Text = "Uploading the log file, please wait..."
            ProcessButton.IconToggled = True
            ' A background thread does not keep the process alive at exit, and STA is set for the
            ' dialogs it shows. This Try only guards starting the thread; errors inside
            ' MakeItAccurate are handled there.
            Dim t1 As New System.Threading.Thread(AddressOf MakeItAccurate)
            t1.IsBackground = True
            t1.SetApartmentState(ApartmentState.STA)
            t1.Start()

        Catch
            MessageBox.Show("Can not access files. No internet access.", "Warning!")
        End Try

    End Sub

    ''' <summary>
    ''' Runs off the UI thread, so every control change goes through status.Invoke. The steps must
    ''' run in order: create the job, upload the log, attach the uploaded dataset, start the job,
    ''' then poll. Each failed step clears the status and the busy picture.
    ''' </summary>
    Private Sub MakeItAccurate()


        Dim start As DateTime = DateTime.Now

        Dim lot As Integer = 0
        Dim date_str As String = Format(start, "yyyy.MM.dd HH:mm:ss").ToString().Replace(":", "").ToString().Replace(" ",
                                                                                                                    "").ToString()
        Try
            Dim watch As New Stopwatch() '表示時間

            Dim jobClient = New RestClient(server + "/api/Job")
            Dim request = New RestRequest(Method.POST)
            Dim serializer = New JavaScriptSerializer()
            ' The job body carries the name "djiRTK" and jobType id 3; the new job's id is read
            ' from payload.id in the reply.
            Dim data = New With {
                    .name = "djiRTK",
                    .jobType = New With {.id = 3}
            }

            Dim json As String = serializer.Serialize(data)
            request.AddHeader("Authorization", " Bearer " + Form1.token)
            request.AddHeader("Content-Type", "application/json")
            request.AddParameter("application/json", json, ParameterType.RequestBody)
            Dim response = jobClient.Execute(request)
            If response.StatusCode = HttpStatusCode.OK Then
                Dim jobID As String = JsonConvert.DeserializeObject(response.Content)("payload")("id")
                ' results(0) is "True" on success, and results(1) is the dataset id attached
                ' below. The 10 s sleep comes before the attach call.
                Dim results = UploadFile(AircraftLog.Text, "rtk.obs")
                If results(0) = "True" Then
                    Thread.Sleep(10000)
                    Dim client3 = New RestClient(server + "/api/Job/" + jobID + ".inputDatasets/" +
                                                 results(1).ToString())
                    Dim request3 = New RestRequest(Method.POST)
                    request3.AddHeader("cache-control", "no-cache")
                    request3.AddHeader("Authorization", " Bearer " + Form1.token)
                    request3.AddParameter("application/json", "{}", ParameterType.RequestBody)
                    Dim response3 = client3.Execute(request3)

                    If response3.StatusCode = HttpStatusCode.OK Then
                        If runJob(jobID) Then
                            lot = 0
                            status.Invoke(Sub()
                                              status.Text = "Processing may take a few minutes..."
                                          End Sub)
                            ' Polls every 30 s for at most 300 rounds, about 150 minutes. Statuses
                            ' other than failed or finished, including the "False" that
                            ' getJobStatus returns on error, just keep the loop going.
                            Do
                                Dim job = getJobStatus(jobID)
                                If job(0).tolower = "failed" Then
                                    MessageBox.Show(
                                        "Sorry, processing failed. Please try again later. If you continue to experience issues please contact support.")
                                    status.Invoke(Sub()
                                                      status.Text = ""
                                                      ProcessingPictureBox.Visible = False
                                                  End Sub)
                                    Exit Do
                                ElseIf job(0).tolower = "finished" Then
                                    If (My.Computer.FileSystem.FileExists(IO.Path.Combine(folder_path, "_processing",
                                                                                          "PPK_Out.pos"))) Then _
                                        Kill(IO.Path.Combine(folder_path, "_processing", "PPK_Out.pos"))
                                    ' The copy below requires PPK_Out.pos to exist after
                                    ' getJobResult. If it is missing, CopyFile throws and the
                                    ' outer handler reports that the server is not responding.
                                    getJobResult(job(1), 0)
                                    Dim logDir As String = IO.Path.GetDirectoryName(AircraftLog.Text)
                                    If (My.Computer.FileSystem.FileExists(IO.Path.Combine(folder_path, "_processing",
                                                                                          "nrt.txt"))) Then _
                                        Kill(IO.Path.Combine(folder_path, "_processing", "nrt.txt"))
                                    If (My.Computer.FileSystem.FileExists(IO.Path.Combine(folder_path, "_processing",
                                                                                          "nrt_ITRF.txt"))) Then _
                                        Kill(IO.Path.Combine(folder_path, "_processing", "nrt_ITRF.txt"))
                                    My.Computer.FileSystem.CopyFile(
                                        IO.Path.Combine(folder_path, "_processing", "PPK_Out.pos"),
                                        IO.Path.Combine(folder_path, "_processing", "nrt.txt"), True)
                                    status.Invoke(Sub()
                                                      status.Text = ""
                                                  End Sub)
                                    status.Invoke(Sub()
                                                      VisualMapControl.ClearMakers()

                                                      Dim txtPath = IO.Path.Combine(folder_path, "_processing",
                                                                                    "nrt.txt")
                                                      If System.IO.File.Exists(txtPath) Then

                                                          ' Reads nrt.txt and sorts the positions. It then
                                                          ' passes them, with eventEpochs, to
                                                          ' CameraCoordinatesHelper.Convert, whose result goes
                                                          ' to extract_cameras; all of this runs on the UI
                                                          ' thread.
                                                          Dim posEpochs = PosFileReader.ReadPosFile(txtPath, True)

                                                          Dim collection = New IndexedPositionCollection(posEpochs)
                                                          collection.Sort()
                                                          Dim cameraCoords = CameraCoordinatesHelper.Convert(eventEpochs,
                                                                                                             collection, 0, Nothing)

                                                          extract_cameras(cameraCoords)
                                                      End If

                                                      ProcessingPictureBox.Hide()
                                                      status.Text = ""
                                                      ProcessingPictureBox.Visible = False
                                                      OpenImageFolderButton.Enabled = True
                                                  End Sub)
                                    Exit Do
                                End If

                                Thread.Sleep(30000)
                                lot += 1
                            Loop While lot < 300
                        Else
                            status.Invoke(Sub()
                                              status.Text = ""
                                              ProcessingPictureBox.Visible = False
                                          End Sub)
                        End If
                    Else
                        status.Invoke(Sub()
                                          status.Text = ""
                                          ProcessingPictureBox.Visible = False
                                      End Sub)
                        MessageBox.Show("Unable to upload, please try again.")
                    End If
                Else
                    status.Invoke(Sub()
                                      status.Text = ""
                                      ProcessingPictureBox.Visible = False
                                  End Sub)
                    MessageBox.Show("Unable to upload, please try again.")
                End If
            Else
                status.Invoke(Sub()
                                  status.Text = ""
                                  ProcessingPictureBox.Visible = False
                              End Sub)
                MessageBox.Show(
                    "Server not responding, please try again later or contact us for help.")
            End If
        Catch ex As Exception
            status.Invoke(Sub()
                              status.Text = ""
                              ProcessingPictureBox.Visible = False
                          End Sub)
            MessageBox.Show(
                "Server not responding, please try again later or contact us for help.")
        End Try
    End Sub

    ''' <summary>
    ''' Returns {status, id} from the first entry of the batch list whose parent is jobID. A non-OK
    ''' reply, an exception or an empty payload returns {"False", "0"}.
    ''' </summary>
    Function getJobStatus(jobID As String)
        Try
            Dim token As String = getAccount()(0)

            Dim batchClient = New RestClient(server + "/api/JobBatch?parent=" + jobID)
            Dim request = New RestRequest(Method.GET)
            Dim serializer = New JavaScriptSerializer
            request.AddHeader("Authorization", " Bearer " + Form1.token)
            Dim response As IRestResponse = batchClient.Execute(request)
            Dim content As String = response.Content
            If response.StatusCode = HttpStatusCode.OK Then
                Dim data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(content)
                Dim json = data("payload")
                Dim status As String = json(0)("status")
                Dim id As String = json(0)("id")
                Dim re As String() = {status, id}
                Return re
            End If
        Catch
            Dim re As String() = {"False", "0"}
            Return re
        End Try
        Dim re1 As String() = {"False", "0"}
        Return re1
    End Function

    ''' <summary>
    ''' Sends a GET with the bearer token and parses the body without checking the status code. The
    ''' result is the loosely typed tree that JsonConvert gives without a target type, and an empty
    ''' body yields Nothing.
    ''' </summary>
    Function getJsonAPI(servern As String)
        Dim client = New RestClient(servern)
        Dim request = New RestRequest(Method.GET)
        request.AddHeader("cache-control", "no-cache")
        request.AddHeader("Authorization", " Bearer " + Form1.token)
        Dim response As IRestResponse = client.Execute(request)
        Dim js As New JavaScriptSerializer

        Return JsonConvert.DeserializeObject(response.Content)
    End Function

End Class
