' Form1's startup and GNSS-processing status code. The constructor seeds the form's shared state.
' Form1_Load configures culture, logging, version, preferences, saved credentials, licence and
' controls, and SetLicenceInfo later edits the title it built. Sync_Output parses solver progress
' lines into the status text and progress bar, and ProcessExited restores the controls when the
' external process ends. define_geoid makes sure the selected geoid's grid folder exists before
' use, unpacking a bundled zip or downloading one. The timestamp import reads a marker file and,
' for raw aircraft logs, converts them to observation files before processing.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports PhotoPPK.Gnss
Imports PhotoPPK.GnssTime

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Seeds every piece of form state before InitializeComponent runs, so designer-created
    ''' controls and later handlers never see Nothing collections. startDate is the start of GPS
    ''' time. decimal_char starts from the current culture but Form1_Load later forces it to ".".
    ''' </summary>
    Public Sub New()
        rover_cords = New ArrayList()
        server = My.Settings.PortalServer
        productId = 0L
        startDate = New Date(1980, 1, 6, 0, 0, 0)
        extractedForwardCameraCoordinates = New DataTable()
        lastDialogCloseTime = Date.MinValue
        rover_ecef = New ArrayList()
        us_cors = False
        base_rinex = ""
        email_sent = False
        coords_geo = New ArrayList()
        dj = False
        isdji_missing = False
        fetchedCors = False
        eventEpochs = New List(Of Double)()
        flightSet = New FlightSet()
        flightReportLines = New List(Of String)()
        event_velocities = New List(Of Double())()
        photoEventIndex = New List(Of Integer)()
        ' The lookup dictionaries compare keys ignoring case, so keys such as file paths or names
        ' that differ only in letter case find the same entry.
        msSiblings = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        msExifData = New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        photoPaths = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        wimages = New ArrayList()
        mismatch = False
        delta = 0
        tolerance = 1.2
        sline = 0
        mrk_file = ""
        prjs = ""
        ts_original = New ArrayList()
        obsInterval = 0
        con = "def.conf"
        processing_type = ""
        sender_tab_index = CInt("0")
        img_dist = New ArrayList()
        xshift = 0
        yshift = 0
        lcs_proj = ""
        decimal_char = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        geo_cnt = 0
        geoid_0 = 0
        ' -1 is the "no previous line" value for this index.
        nPrevLineIndex = -1
        cors_dir = ""
        cors_path = ""
        verify_star = False
        marks_offset = New ArrayList()
        ' -1 leaves the remaining trial days unset until a licence check supplies them.
        trialDaysRemaining = -1
        geoidCount = 0
        geoid0 = 0
        failedProcessCounter = 0
        gpsWeek = 0
        gpsSecondsOfWeek = 0
        isDJIM4 = False
        freeflyCS = New Dictionary(Of String, String())()
        useUSSpelling = False
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sends window message &amp;H410 to the bar's native handle, with the ProgressBarColor value
    ''' as the first message parameter, to change the bar's colour.
    ''' </summary>
    Private Shared Sub ChangeProgBarColor(ByVal ProgressBar_Name As ProgressBar, ByVal ProgressBar_Color As ProgressBarColor)
        SendMessage(ProgressBar_Name.Handle, &H410, ProgressBar_Color, 0)
    End Sub

    ''' <summary>
    ''' Event handler for the end of an external process. Invoke runs the reset on the form's UI
    ''' thread, so it can be raised from whichever thread reports the exit. Any exception, such as
    ''' one raised when the form is already gone, is swallowed.
    ''' </summary>
    Private Sub ProcessExited(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Invoke(New Action(Sub()
                                  cmdtext.Visible = False
                                  ppp_ProgressBar.Visible = False
                                  ppp_ProgressBar.Value = 0
                                  view_graph.Visible = True
                                  ppp_ProgressBar.Value = 0
                                  ProcessButton.Enabled = True
                                  Insert.Enabled = True
                                  VisualMapControl.ClearMakers()

                                  ' Columns return to Fill sizing after processing so the grid
                                  ' stretches across the available width.
                                  For Each column As DataGridViewColumn In DataGridView1.Columns
                                      column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                                  Next

                                  HideProcessingSpinner()
                                  OpenImageFolderButton.Enabled = True
                              End Sub))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles one output line from the solver. Only lines beginning "processing : yyyy/MM/dd" are
    ''' used, and the rest are ignored. The epoch time is turned into seconds since t_start, and
    ''' those seconds drive both the progress bar value and the status text.
    ''' </summary>
    Private Sub Sync_Output(ByVal [text] As String)
        Dim timeStamp As String
        Dim _t As Date = New Date(1)
        Dim Q_value As String = ""
        ' Once processing_type has become "Backward" it stays that way, and any other value is
        ' reset to "GNSS" on each call.
        If processing_type <> "Backward" Then processing_type = "GNSS"
        Dim sync_outputn As Object
        Dim regex_str As String = "^processing\s*:\s*\d{4}/\d{2}/\d{2}"

        Dim progressColor As ProgressBarColor = ProgressBarColor.Green

        Try
            If Not String.IsNullOrWhiteSpace(text) AndAlso Regex.IsMatch(text, regex_str) Then
                ' For a line shaped like "processing : yyyy/MM/dd HH:mm:ss Q=n", splitting on "/"
                ' gives the year part, the month, and "dd HH:mm:ss Q=n". The day, time and quality
                ' fields are then split on spaces, the time on colons, and the quality on "=".
                Dim split As String() = text.Split(New [Char]() {"/"c})
                Dim timeValueElements As String() = split(0).Split(New [Char]() {":"c})
                Dim triggerTimeElements As String() = split(2).Split(New [Char]() {" "c})
                Dim qualityElements As String() = triggerTimeElements(2).Split(New [Char]() {"="c})
                Dim timeElements As String() = triggerTimeElements(1).Split(New [Char]() {":"c})
                ' A seconds field of 60, as seen at a leap second, would make Date.Parse fail, so
                ' it is clamped to 59.
                If Convert.ToInt16(timeElements(2)) = 60 Then
                    timeElements(2) = "59"
                End If
                _t = Date.Parse(timeValueElements(1) & "/" & split(1) & "/" & triggerTimeElements(0) & " " & timeElements(0) & ":" & timeElements(1) & ":" & timeElements(2))
                timeStamp = Format(_t.ToLocalTime(), "yyyy.MM.dd HH:mm:ss")
                ' Elapsed seconds from t_start. For example, an epoch 1800 s after t_start gives
                ' 1800, which becomes the progress bar value.
                sync_outputn = (_t - t_start).TotalSeconds

                ' When the elapsed time comes within 5 s of the bar's Maximum, the forward pass is
                ' treated as complete and the label switches to the backward pass.
                If Math.Abs(sync_outputn - ppp_ProgressBar.Maximum) < 5 Then
                    processing_type = "Backward"
                End If

                ' The checks run in order and a later match overwrites an earlier one. A quality
                ' field containing "5" therefore always ends with the single-solution note, and a
                ' value containing none of 1, 2 or 5 shows no Q text.
                If qualityElements(1).Contains("2") Then
                    Q_value = "Q=" & qualityElements(1)
                End If

                If qualityElements(1).Contains("1") Then
                    Q_value = "Q=" & qualityElements(1)
                End If

                If qualityElements(1).Contains("5") Then
                    Q_value = "Q=" & qualityElements(1) & " Single Solution~3m "
                End If

                cmdtext.Text = "  " & processing_type & " Processing: " & timeStamp.ToString & " " & Q_value
                cmdtext.BorderStyle = BorderStyle.None
                ' DoEvents lets the label repaint while parsing continues on the UI thread.
                Application.DoEvents()
                ppp_ProgressBar.Invoke(New Action(Sub()
                                                      ppp_ProgressBar.Value = Math.Abs(sync_outputn)
                                                      ChangeProgBarColor(ppp_ProgressBar, progressColor)
                                                  End Sub))
            End If
        Catch ex As Exception
            Logging.Logger.Error(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Straight-line interpolation through (x1,y1) and (x2,y2). For example, (0,10), (10,20) and
    ''' x=5 gives 10 + 5·10/10 = 15. Equal x1 and x2 divide by zero, which yields Infinity or NaN
    ''' for Double.
    ''' </summary>
    Function linear(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x As Double) As Double
        Return y1 + (x - x1) * (y2 - y1) / (x2 - x1)
    End Function
    ''' <summary>
    ''' Makes the grid folder for the selected geoid_name exist under .\Geoids before it is used.
    ''' Bundled geoids are unzipped on first use. Other known names are unzipped from a local zip
    ''' when one is present, or downloaded otherwise. The fn1–fn6 fields are cleared first so values
    ''' from a previous geoid do not carry over.
    ''' </summary>
    Public Sub define_geoid()
        Try

            fn1 = ""
            fn2 = ""
            fn3 = ""
            fn4 = ""
            fn5 = ""
            fn6 = ""

            ' Matching uses Contains and the first matching branch wins, so order matters. A name
            ' containing "AusGeoid09" also contains "Geoid09", but it is caught here before the
            ' download branch is reached.
            If geoid_name.Contains("AusGeoid09") Then
                If Not Directory.Exists(".\Geoids\AusGeoid09") Then
                    Directory.CreateDirectory(".\Geoids\AusGeoid09")
                    ZipFile.ExtractToDirectory(".\Geoids\AusGeoid09.zip", ".\Geoids\AusGeoid09\")
                    ' Each bundled branch extracts only when the folder is missing, then pauses
                    ' three seconds after extracting.
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("AusGeoid98") Then
                If Not Directory.Exists(".\Geoids\AusGeoid98") Then
                    Directory.CreateDirectory(".\Geoids\AusGeoid98")
                    ZipFile.ExtractToDirectory(".\Geoids\AusGeoid98.zip", ".\Geoids\AusGeoid98\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("AusGeoid2020") Then
                If Not Directory.Exists(".\Geoids\AusGeoid2020") Then
                    Directory.CreateDirectory(".\Geoids\AusGeoid2020")
                    ZipFile.ExtractToDirectory(".\Geoids\AusGeoid2020.zip", ".\Geoids\AusGeoid2020\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("RH2000") Then
                If Not Directory.Exists(".\Geoids\RH2000") Then
                    Directory.CreateDirectory(".\Geoids\RH2000")
                    ZipFile.ExtractToDirectory(".\Geoids\RH2000.zip", ".\Geoids\RH2000\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("EGM96") Then
                If Not Directory.Exists(".\Geoids\EGM96") Then
                    Directory.CreateDirectory(".\Geoids\EGM96")
                    ZipFile.ExtractToDirectory(".\Geoids\EGM96.zip", ".\Geoids\EGM96\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("NZ2009") Then
                If Not Directory.Exists(".\Geoids\NZ2009") Then
                    Directory.CreateDirectory(".\Geoids\NZ2009")
                    ZipFile.ExtractToDirectory(".\Geoids\NZ2009.zip", ".\Geoids\NZ2009\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("NZ2016") Then
                If Not Directory.Exists(".\Geoids\NZ2016") Then
                    Directory.CreateDirectory(".\Geoids\NZ2016")
                    ZipFile.ExtractToDirectory(".\Geoids\NZ2016.zip", ".\Geoids\NZ2016\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("NZAuk16") Then
                If Not Directory.Exists(".\Geoids\NZAuk16") Then
                    Directory.CreateDirectory(".\Geoids\NZAuk16")
                    ZipFile.ExtractToDirectory(".\Geoids\NZAuk16.zip", ".\Geoids\NZAuk16\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("Geoid18") Then
                If Not Directory.Exists(".\Geoids\Geoid18") Then
                    Directory.CreateDirectory(".\Geoids\Geoid18")
                    ZipFile.ExtractToDirectory(".\Geoids\Geoid18.zip", ".\Geoids\Geoid18\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("NN2000") Then
                If Not Directory.Exists(".\Geoids\NN2000") Then
                    Directory.CreateDirectory(".\Geoids\NN2000")
                    ZipFile.ExtractToDirectory(".\Geoids\NN2000.zip", ".\Geoids\NN2000\")
                    Thread.Sleep(3000)
                End If
            ElseIf geoid_name.Contains("OSGM15") Then
                If Not Directory.Exists(".\Geoids\OSGM15") Then
                    Directory.CreateDirectory(".\Geoids\OSGM15")
                    ZipFile.ExtractToDirectory(".\Geoids\OSGM15.zip", ".\Geoids\OSGM15\")
                    Thread.Sleep(3000)
                End If
            Else

                Dim srcUri As String = Nothing
                Dim destDir As String = Nothing

                ' Names not matched above are looked up in this second list. If none matches,
                ' destDir stays Nothing and nothing is extracted or downloaded.
                If geoid_name.Contains("EGM2008") Then
                    srcUri = My.Settings.GeoidUrl & "EGM2008.zip"
                    destDir = ".\Geoids\EGM2008"
                ElseIf geoid_name.Contains("CGG2013") Then
                    srcUri = My.Settings.GeoidUrl & "CGG2013.zip"
                    destDir = ".\Geoids\CGG2013"
                ElseIf geoid_name.Contains("Geoid99") Then
                    srcUri = My.Settings.GeoidUrl & "Geoid99.zip"
                    destDir = ".\Geoids\Geoid99"
                ElseIf geoid_name.Contains("Geoid03") Then
                    srcUri = My.Settings.GeoidUrl & "Geoid03.zip"
                    destDir = ".\Geoids\Geoid03"
                ElseIf geoid_name.Contains("Geoid09") Then
                    srcUri = My.Settings.GeoidUrl & "Geoid09.zip"
                    destDir = ".\Geoids\Geoid09"
                ElseIf geoid_name.Contains("Geoid12a") Then
                    srcUri = My.Settings.GeoidUrl & "Geoid12a.zip"
                    destDir = ".\Geoids\Geoid12a"
                ElseIf geoid_name.Contains("Geoid12b") Then
                    srcUri = My.Settings.GeoidUrl & "Geoid12b.zip"
                    destDir = ".\Geoids\Geoid12b"
                ElseIf geoid_name.Contains("HTv2-1997") Then
                    srcUri = My.Settings.GeoidUrl & "HTv2-1997.zip"
                    destDir = ".\Geoids\HTv2-1997"
                ElseIf geoid_name.Contains("HTv2-2002") Then
                    srcUri = My.Settings.GeoidUrl & "HTv2-2002.zip"
                    destDir = ".\Geoids\HTv2-2002"
                ElseIf geoid_name.Contains("HTv2-2010") Then
                    srcUri = My.Settings.GeoidUrl & "HTv2-2010.zip"
                    destDir = ".\Geoids\HTv2-2010"
                End If

                If destDir IsNot Nothing And Not Directory.Exists(destDir) Then

                    ' Try to extract from a bundled zip file first.
                    Dim success As Boolean = False
                    ' A local archive sitting beside the target folder, for example
                    ' .\Geoids\EGM2008.zip, is preferred over a download. Extraction errors are
                    ' ignored so that the download path runs instead.
                    Dim assetZipFile As String = String.Format("{0}.zip", destDir)
                    If File.Exists(assetZipFile) Then
                        Try
                            ZipFile.ExtractToDirectory(assetZipFile, destDir)
                            success = True
                        Catch
                        End Try
                    End If

                    ' If that failed, download a new copy
                    If Not success Then
                        GeoidDownloader.Download(srcUri, destDir)
                        Dim downloadResult As DialogResult = GeoidDownloader.ShowDialog()
                        ' If the user cancels or aborts the download, both the field and the
                        ' coordinate-system form fall back to "Ellipsoid" heights, so no missing
                        ' grid is used later.
                        If (downloadResult = DialogResult.Cancel Or downloadResult = DialogResult.Abort) Then
                            geoid_name = "Ellipsoid"
                            CS_form.datum_text.Text = "Ellipsoid"
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure is shown to the user in full rather than logged.
            MessageBox.Show(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the window title after the "Version x.y.z" text that Form1_Load appends, adding a
    ''' trial, demo, expiry or support notice. If the title has no such text, the regex replaces
    ''' nothing and only the trial-text removal can change it. With no licence, the caller's
    ''' daysRemaining is shown as a trial and the trial flag is left as it was.
    ''' </summary>
    Public Sub SetLicenceInfo(licence As Licence, daysRemaining As Integer)
        Dim pattern = "(Version\s\d+\.\d+\.\d+)"
        Dim trialInfo As String

        If licence IsNot Nothing Then
            If String.IsNullOrEmpty(licence.data.expiryDate) Then
                ' Expires in a long time! We won't bother converting to a date.
                daysRemaining = Integer.MaxValue
            Else
                ' The expiry is parsed under the en-US culture that Form1_Load sets. delta.Days
                ' truncates, so 1.9 days left shows as 1.
                Dim expiry As Date = Date.Parse(licence.data.expiryDate)
                Dim delta = expiry.Subtract(Date.UtcNow)
                daysRemaining = delta.Days
            End If

            ' An expired licence shows 0 days rather than a negative count.
            If daysRemaining < 0 Then
                daysRemaining = 0
            End If

            ' licenceType 1 is shown as a trial and 2 as a demo. Any other value is a full
            ' licence, which warns only when support has lapsed or fewer than 30 days remain. The
            ' demo branch leaves the trial flag unchanged.
            If licence.data.licenceType = 1 Then
                ' The plural "s" is added for every count except 1, for example "1 day" but "0
                ' days" or "5 days".
                trialInfo = String.Format(" (Trial {0} day{1} remaining)", daysRemaining, IIf(daysRemaining <> 1, "s", ""))
                trial = True
            ElseIf licence.data.licenceType = 2 Then
                trialInfo = ""
                If daysRemaining < 30 Then
                    trialInfo = trialInfo & String.Format(" (Demo {0} day{1} remaining)", daysRemaining, IIf(daysRemaining <> 1, "s", ""))
                    RenewLicenceLabel.Visible = True
                End If
                ActivationLabel.Text = "Transfer License"

            Else
                trialInfo = ""
                If licence.data.IsOutOfSupport Then
                    trialInfo = trialInfo & " (Software support subscription has expired)"
                    RenewLicenceLabel.Visible = True
                ElseIf daysRemaining < 30 Then
                    trialInfo = trialInfo & String.Format(" ({0} day{1} remaining)", daysRemaining, IIf(daysRemaining <> 1, "s", ""))
                    RenewLicenceLabel.Visible = True
                End If
                ActivationLabel.Text = "Transfer License"
                trial = False
            End If
        Else
            trialInfo = String.Format(" (Trial {0} day{1} remaining)", daysRemaining, IIf(daysRemaining <> 1, "s", ""))
        End If

        ' "$1" keeps the captured version text and appends the notice right after it.
        Dim replacement = "$1" & trialInfo
        Dim newTitle = Regex.Replace(Me.Text, pattern, replacement)

        ' For non-trial licences, any "(Trial …)" text left from an earlier call is removed, and
        ' the surrounding whitespace is trimmed.
        If Not trial Then
            Dim oldTrialPattern = "\(Trial.*?\)"
            newTitle = Regex.Replace(newTitle, oldTrialPattern, "")
            newTitle = newTitle.Trim()
        End If

        Me.Text = newTitle
    End Sub

    ''' <summary>
    ''' Startup sequence. Settings, version, preferences and saved credentials load before the
    ''' licence check, and the application exits if that check fails. Controls, data tables, geoids
    ''' and coordinate systems are prepared only after a valid licence, and the background update
    ''' check starts last.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        useUSSpelling = RegionInfo.CurrentRegion.TwoLetterISORegionName = "US"
        If useUSSpelling Then
            HelpCentreButton.Text = "Help Center"
        End If

        ' Forcing the en-US culture makes date and number parsing, such as Date.Parse in
        ' SetLicenceInfo and the solver output, use "." decimals regardless of the user's locale.
        ' The region check for spelling runs before this.
        Application.CurrentCulture = New CultureInfo("EN-US")
        ActivationLabel.Visible = False
        Logging.ConfigureLogging()
        Logging.Logger.Info(String.Format("Software is installed in: {0}", Application.StartupPath))

        Try
            Dim versionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
            installedVersion = String.Format("{0}.{1}.{2}", versionInfo.ProductMajorPart, versionInfo.ProductMinorPart, versionInfo.ProductBuildPart)
            ' SetLicenceInfo later searches the title for this "Version x.y.z" text.
            Me.Text = Me.Text & " - Version " & installedVersion
            Logging.Logger.Info(String.Format("Software version: {0}", installedVersion))
        Catch ex As Exception
            ' A placeholder version is used when the file version cannot be read, and the failure
            ' is logged.
            installedVersion = "99.99.99"
            Logging.Logger.Error(ex, "An error occurred retrieving the software version")
        End Try
        Me.WindowState = FormWindowState.Maximized
        ServicePointManager.DefaultConnectionLimit = 1000

        Try
            Dim pref As String = Path.Combine(Application.StartupPath, PreferencesFileName)
            If File.Exists(pref) Then
                preferences = PreferencesForm.LoadFromFile(pref)
            End If
        Catch ex As Exception
            MessageBox.Show("Failed to load user preferences.")
        Finally
            ' Preferences are never left as Nothing, whether the file is absent, unreadable or
            ' loaded successfully.
            If preferences Is Nothing Then preferences = New PreferencesData()
        End Try

        Try
            ' The first line holds the client ID. The second holds a secret protected with Windows
            ' DPAPI for the current user, so decryption fails under another account and is only
            ' logged.
            If My.Computer.FileSystem.FileExists(Application.StartupPath & "\mrem.dat") Then
                Dim returnValue() As String = File.ReadAllLines(Application.StartupPath & "\mrem.dat")
                Base_station_frm.cID.Text = returnValue(0)
                Base_station_frm.Secret.Text = System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(returnValue(1)), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
                Base_station_frm.CheckBox1.Checked = True
            End If
        Catch ex As Exception
            Logging.Logger.Error(ex, "An error occurred fetching the MIA credentials")
        End Try
        Try
            If My.Computer.FileSystem.FileExists(Application.StartupPath & "\rem.lst") Then
                Dim returnValue() As String = System.IO.File.ReadAllLines(Application.StartupPath & "\rem.lst")
                ' Only the first line of rem.lst is read, as "user,password" protected for this user.
                ' Text after a second comma is ignored.
                returnValue = System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(returnValue(0)), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)).Split(New [Char]() {","c})
                Base_station_frm.net_usr.Text = returnValue(0)
                Base_station_frm.net_pass.Text = returnValue(1)
            End If
        Catch ex As Exception
            Logging.Logger.Error(ex, "An error occurred fetching the SmartNet credentials")
        End Try

        ' Matches the en-US culture set above, overriding the separator captured in the
        ' constructor.
        decimal_char = "."

        ' Without a valid licence the application exits and none of the control setup below runs.
        If Not CheckLicence() Then
            Application.Exit()
            Exit Sub
        End If

        ActivationLabel.Visible = True

        fn1 = ""
        fn2 = ""
        fn3 = ""
        fn4 = ""
        fn5 = ""
        fn6 = ""
        ' Columns of the table that holds the extracted forward-pass camera positions.
        extractedForwardCameraCoordinates.Columns.Add("ID", GetType(Int32))
        extractedForwardCameraCoordinates.Columns.Add("Latitude", GetType(Double))
        extractedForwardCameraCoordinates.Columns.Add("Longitude", GetType(Double))
        extractedForwardCameraCoordinates.Columns.Add("Ellipsoid Height(m)", GetType(Double))
        extractedForwardCameraCoordinates.Columns.Add("Accuracy(m)", GetType(Double))
        extractedForwardCameraCoordinates.Columns.Add("Standard Deviation", GetType(Double))
        extractedForwardCameraCoordinates.Columns.Add("Trigger Interval", GetType(Double))
        extractedForwardCameraCoordinates.Columns.Add("Local Trigger Time", GetType(String))

        ' Strips axes, labels, grids and tick marks so the overlap chart shows only its two thick
        ' series.
        DataOverlapGraph.ChartAreas(0).AxisX.LineWidth = 0
        DataOverlapGraph.ChartAreas(0).AxisY.LineWidth = 0
        DataOverlapGraph.ChartAreas(0).AxisX.LabelStyle.Enabled = False
        DataOverlapGraph.ChartAreas(0).AxisY.LabelStyle.Enabled = False

        DataOverlapGraph.ChartAreas(0).AxisX.MajorGrid.Enabled = False
        DataOverlapGraph.ChartAreas(0).AxisY.MajorGrid.Enabled = False
        DataOverlapGraph.ChartAreas(0).AxisX.MinorGrid.Enabled = False
        DataOverlapGraph.ChartAreas(0).AxisY.MinorGrid.Enabled = False

        DataOverlapGraph.ChartAreas(0).AxisX.MajorTickMark.Enabled = False
        DataOverlapGraph.ChartAreas(0).AxisY.MajorTickMark.Enabled = False
        DataOverlapGraph.Series(0).BorderWidth = 6
        DataOverlapGraph.Series(1).BorderWidth = 6

        DataGridView1.EnableHeadersVisualStyles = False
        DataGridView1.ColumnHeadersDefaultCellStyle.BackColor = Color.OldLace
        DataGridView1.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(64, 64, 64)

        ' Sorting is turned off on every grid column, so rows stay in the order they were added.
        For Each column As Object In DataGridView1.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' Elevation mask choices from 5 to 30 in steps of 5.
        MaskAngle.Items.Add("5")
        MaskAngle.Items.Add("10")
        MaskAngle.Items.Add("15")
        MaskAngle.Items.Add("20")
        MaskAngle.Items.Add("25")
        MaskAngle.Items.Add("30")

        Camera_form.cameratype.SelectedIndex = 0
        model_label.Text = Camera_form.cameratype.SelectedItem.ToString

        Try
            Dim countries() As String = IO.File.ReadAllLines(Application.StartupPath & "\cnts.lst")

            ' Only lines containing "country" are used, and the text after the first colon is
            ' added to the list. A matching line with no colon throws, which stops the loop and is
            ' logged.
            For i As Integer = 0 To countries.Count - 1
                If countries(i).Contains("country") Then
                    Base_station_frm.Country_lst.Items.Add(countries(i).Split(New [Char]() {":"c})(1))
                End If
            Next
        Catch ex As Exception
            Logging.Logger.Error(ex, "An error occurred fetching the country list")
        End Try

        dj = False
        Try
            ' Leftover intermediate files from an earlier run are deleted from the current working
            ' directory, so stale marks, events or solutions are not read back.
            If File.Exists("marks.xml") Then
                Kill("marks.xml")
            End If

            If File.Exists("events.txt") Then
                Kill("events.txt")
            End If


            If File.Exists("log2.ppk") Then
                Kill("log2.ppk")
            End If


            If File.Exists("log.ppk") Then
                Kill("log.ppk")
            End If

        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to clean up some files on startup")
        End Try

        InitGeoids()
        InitCoordinateSystems()

        ' Runs after InitGeoids and InitCoordinateSystems.
        CS_form.ResetCoordinateSystem()

        Dim updateCheck = New UpdateChecker(Me, Me.productId)
        ' The handler is attached before the background check starts, so an update found quickly
        ' is not missed.
        AddHandler updateCheck.UpdateAvailable, AddressOf OnUpdateAvailable
        updateCheck.StartBackgroundCheck()
    End Sub

    ''' <summary>
    ''' Imports a camera timestamp file for a single-flight mission, either an MRK file or a Freefly
    ''' image log. Multi-flight missions read their marker files automatically, so manual import is
    ''' refused for them.
    ''' </summary>
    Private Sub ImportTimestampButton_Click(sender As Object, e As EventArgs) Handles ImportTimestampButton.Click
        If flightSet.IsMultiFlight Then
            MessageBox.Show("In a multi-flight mission the timestamps are read automatically from each flight's marker file. To use a different marker file, re-import the flight logs.", "Multi-Flight Mission")
            Exit Sub
        End If

        OpenFileDialog1.Filter = "MRK Timestamp File (*.MRK)|*.MRK|Freefly Image Log|imagelog.json"

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            ProcessEventFile(OpenFileDialog1.FileName, True)
            UpdateEventFileStatus(True)
            Dim fileExt = IO.Path.GetExtension(AircraftLog.Text).ToLower
            ' Raw aircraft logs (.bin, .dat, .rtk) are converted first. After a successful
            ' conversion, the same-named .obs file in the same folder replaces the log path and is
            ' processed as RINEX.
            If fileExt = ".bin" Or fileExt = ".dat" Or fileExt = ".rtk" Then
                ' Base import stays disabled while conversion runs and is re-enabled afterwards,
                ' even if conversion fails.
                ImportBaseButton.Enabled = False
                ShowProcessingSpinner("Processing Log File")
                Application.DoEvents()
                Dim result = rtcmConvert(AircraftLog.Text)
                If result Then
                    AircraftLog.Text = Path.GetDirectoryName(AircraftLog.Text) & "\" & Path.GetFileNameWithoutExtension(AircraftLog.Text) & ".obs"
                    ProcessRinexFile(AircraftLog.Text)
                End If
                HideProcessingSpinner()
                ImportBaseButton.Enabled = True
            End If
        Else
            UpdateEventFileStatus(False)
        End If

        ' Base import is enabled whenever any event epochs exist, including ones from an earlier
        ' import when this dialog is cancelled.
        If eventEpochs.Count > 0 Then
            ImportBaseButton.Enabled = True
        End If
    End Sub
End Class
