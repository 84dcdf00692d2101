' Exports and geotags the rows of DataGridView2. Column 0 holds the photo name, columns 3 to 5 the
' latitude/X, longitude/Y and height, column 6 the accuracy, column 7 the ground-target tick, and
' hidden columns 8 to 10 yaw, pitch and roll. Ticking column 7 commits the edit at once, which
' raises CellValueChanged, which refreshes the export button's look through
' HasGroundTargetsChecked. exportgroundphotos_Click writes ticked rows, lowered by the
' camera-to-ground height, to a CSV or TXT file. geotag_Click writes every row to a temporary
' exiftool CSV, runs exiftool in two or three passes, then checks lastExifToolUpdatedCount to
' decide whether to report success.
Partial Public Class geotg_form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Camera-to-ground height from the CameraGroundHeight dialog, subtracted from every exported
    ''' ground-target height.
    ''' </summary>
    Public Shared g_h As Double 'meters or feet
    ''' <summary>
    ''' Set to True only after geotagging finishes with at least one photo reported as updated.
    ''' </summary>
    Dim gtag As Boolean
    ''' <summary>
    ''' Read after the exiftool passes in geotag_Click; a value of 0 shows the "no changes" warning
    ''' and skips the success flags.
    ''' </summary>
    Dim lastExifToolUpdatedCount As Integer

    'saves ellipsoidal heights for export to csv

    Private Sub exportgroundphotos_Click(sender As Object, e As EventArgs) Handles exportgroundphotos.Click
        ' The export needs at least one row ticked in column 7; otherwise only the message is
        ' shown and no dialog opens.
        If Not HasGroundTargetsChecked() Then
            MessageBox.Show("Please check one or more photos as ground targets before exporting.")
        Else
            ' The entered height is copied to Camera_form and parsed into both Form1.gh and g_h.
            ' TryParse leaves 0 on bad input, so heights are then exported unlowered.
            If CameraGroundHeight.ShowDialog = Windows.Forms.DialogResult.OK Then
                Camera_form.groundheight.Text = CameraGroundHeight.CameraToGroundHeightTextBox.Text
                Double.TryParse(Camera_form.groundheight.Text, Form1.gh)
                Double.TryParse(Camera_form.groundheight.Text, g_h) 'groundheight in m or ft
                ' Shown modally before the save dialog; fsep and fformat, read below, give the
                ' field separator and the file filter.
                separtor_form.ShowDialog()

                Dim i As Integer
                Dim xrounded, yrounded, zrounded, hxrounded, hyrounded As Double
                Dim photoname As String = ""

                Dim oWrite As IO.StreamWriter
                Dim foundRows As Boolean = False
                For i = 0 To DataGridView2.RowCount - 1
                    If DataGridView2.Item(7, i).Value = True Then
                        foundRows = True
                        Exit For
                    End If
                Next

                If foundRows Then
                    'save all selected rows
                    If fformat = "CSV" Then
                        ' If fformat is neither "CSV" nor "TXT", the filter keeps whatever value
                        ' it last had.
                        SaveFileDialog1.Filter = "CSV File|*.csv"
                    End If
                    If fformat = "TXT" Then
                        SaveFileDialog1.Filter = "TXT File|*.txt"
                    End If

                    SaveFileDialog1.Title = "Save GPS Control Points"
                    SaveFileDialog1.FileName = ""
                    If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' Opened with append False, so an existing file of the same name is
                        ' overwritten.
                        oWrite = My.Computer.FileSystem.OpenTextFileWriter(SaveFileDialog1.FileName, False)
                        Try

                        Dim xstring, ystring, zstring As String

                        ' Each ticked row becomes one line: photo digits, x, y, ground-lowered z,
                        ' then the column 6 value twice.
                        For i = 0 To DataGridView2.RowCount - 1
                            If DataGridView2.Item(7, i).Value = True Then
                                'get photo number
                                Dim myCharArray As Char() = CStr(DataGridView2.Item(0, i).Value).ToCharArray()

                                ' Keeps only the digits of the photo name, e.g. "DJI_0042.JPG"
                                ' gives "0042". photoname is cleared after each written line so
                                ' digits don't carry into the next row.
                                For Each element As Char In myCharArray
                                    If Char.IsDigit(element) = True Then
                                        photoname = photoname + element
                                    End If
                                Next

                                ' FormatNumber returns a rounded, culture-formatted string that is
                                ' converted back to Double, so z keeps only 2 decimals and the
                                ' 3-decimal round that follows changes nothing.
                                xrounded = FormatNumber(DataGridView2.Item(3, i).Value, 7)
                                yrounded = FormatNumber(DataGridView2.Item(4, i).Value, 7)
                                zrounded = FormatNumber(DataGridView2.Item(5, i).Value, 2)
                                zrounded = Math.Round(zrounded, 3, MidpointRounding.AwayFromZero)


                                xrounded = Math.Round(xrounded, 7, MidpointRounding.AwayFromZero)
                                yrounded = Math.Round(yrounded, 7, MidpointRounding.AwayFromZero)

                                'if >=0 then feet else metres
                                If Form1.is_feet = True Then
                                    'import data value in m
                                    zrounded = zrounded - (g_h / 0.3048)
                                Else
                                    ' Metres: g_h is subtracted as entered. In the feet branch g_h
                                    ' is divided by 0.3048 first, e.g. z 100 and g_h 1.5 give 98.5
                                    ' in metres but 100 − 4.921 = 95.079 in feet.
                                    zrounded = zrounded - (g_h)
                                End If

                                ' Projected coordinates are cut to 3 decimals; WGS84 latitude and
                                ' longitude keep the 7 decimals set above.
                                If Form1.Projection <> "WGS84" Then
                                    zrounded = Math.Round(zrounded, 3, MidpointRounding.AwayFromZero)
                                    xrounded = Math.Round(xrounded, 3, MidpointRounding.AwayFromZero)
                                    yrounded = Math.Round(yrounded, 3, MidpointRounding.AwayFromZero)
                                End If

                                ' Convert.ToString uses the current culture, so in a comma-decimal
                                ' culture "12,5" comes out and is turned into "12.5" just below.
                                xstring = Convert.ToString(xrounded)
                                ystring = Convert.ToString(yrounded)
                                zstring = Convert.ToString(zrounded)

                                If Form1.decimal_char <> "." Then
                                    'reset decimals
                                    xstring = xstring.Replace(Form1.decimal_char, ".")
                                    ystring = ystring.Replace(Form1.decimal_char, ".")
                                    zstring = zstring.Replace(Form1.decimal_char, ".")
                                End If

                                ' Both values come from column 6, so the two accuracy fields
                                ' written per line are always equal.
                                hxrounded = FormatNumber(DataGridView2.Item(6, i).Value, 2)
                                hyrounded = FormatNumber(DataGridView2.Item(6, i).Value, 2)

                                ' Dividing by 0.3048 expresses a metre value in feet, e.g. 0.02
                                ' becomes 0.0656 and rounds to 0.066 below.
                                If Form1.is_feet = True Then
                                    'parse the data values back to SI units
                                    hxrounded = hxrounded / 0.3048
                                    hyrounded = hyrounded / 0.3048
                                End If

                                ' These two are written with InvariantCulture, so unlike x, y and
                                ' z they need no decimal-character replacement.
                                hxrounded = Math.Round(hxrounded, 3, MidpointRounding.AwayFromZero)
                                hyrounded = Math.Round(hyrounded, 3, MidpointRounding.AwayFromZero)
                                'write checkpoints rows to file

                                oWrite.WriteLine(photoname + fsep + xstring + fsep + ystring + fsep + zstring + fsep + hxrounded.ToString(System.Globalization.CultureInfo.InvariantCulture) + fsep + hyrounded.ToString(System.Globalization.CultureInfo.InvariantCulture))
                                photoname = ""
                            End If
                        Next
                        Finally
                        ' The writer is closed even if a row throws; in that case the exception
                        ' skips the completion message below.
                        oWrite.Close()
                        End Try

                        ' Reached only after every ticked row has been written without an
                        ' exception.
                        Dim result = MessageBox.Show($"Ground target coordinates file saved to:{Environment.NewLine}{SaveFileDialog1.FileName}{Environment.NewLine}{Environment.NewLine}Would you like to open the containing folder?",
                            "Export Complete", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                        If result = DialogResult.Yes Then
                            Try
                                ' "/select," opens the folder with the saved file highlighted; any
                                ' failure to start Explorer is ignored.
                                Process.Start("explorer.exe", $"/select,""{SaveFileDialog1.FileName}""")
                            Catch
                            End Try
                        End If
                    End If
                Else
                    ' Reached only if the scan above finds no ticked row.
                    MessageBox.Show("Select the rows containing ground photos. See help for instruction on how to collect check points using your drone.")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True at the first row whose column 7 value equals True, and False when the grid has
    ''' no rows.
    ''' </summary>
    Private Function HasGroundTargetsChecked() As Boolean
        For i As Integer = 0 To DataGridView2.RowCount - 1
            If DataGridView2.Item(7, i).Value = True Then Return True
        Next

        Return False
    End Function

    Friend Sub UpdateExportGroundButtonState()
        ' Only the button's look changes; the click handler runs the same check again before
        ' exporting.
        exportgroundphotos.DisabledAppearance = Not HasGroundTargetsChecked()
    End Sub

    Private Sub DataGridView2_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView2.CurrentCellDirtyStateChanged
        'commit checkbox ticks/unticks to the grid so CellValueChanged fires
        If DataGridView2.IsCurrentCellDirty Then
            ' A checkbox cell stays in edit mode until it loses focus. Committing at once makes
            ' CellValueChanged fire on every tick or untick.
            DataGridView2.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub DataGridView2_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView2.CellValueChanged
        'update export ground targets button as user ticks/unticks checkboxes
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 7 Then
            ' Ignores header-row events and changes in any column but the ground-target column.
            UpdateExportGroundButtonState()
        End If
    End Sub

    'saves ellipsoidal heights for export to csv
    Public Sub resume_ellipsoid()
        ' i is the grid row and advances by one for each triple in geo_coords.
        Dim i As Integer
        i = 0
        Dim ee As Double
        Dim index As Integer

        'save ellipsoid here
        For index = 0 To geo_coords.Count - 1 Step 3
            ee = geo_coords(index + 2)
            ' Invoke runs the lambda on the UI thread and waits for it, so the captured i and ee
            ' still hold this pass's values when it runs.
            DataGridView2.Invoke(Sub() DataGridView2(5, i).Value = ee)
            i += 1
        Next
    End Sub

    'returns a cell value formatted with a period decimal, ready to write to file
    Private Function CellText(col As Integer, row As Integer) As String
        ' An empty cell gives "" instead of throwing.
        Dim v = DataGridView2(col, row).Value
        If v Is Nothing Then Return ""
        Dim s = v.ToString()
        If Form1.decimal_char <> "." Then s = s.Replace(Form1.decimal_char, ".")
        Return s
    End Function

    'converts a metre altitude string to a signed exiftool string e.g. "1403.901" -> "+1403.9", "-12.5" -> "-12.5"
    Private Shared Function SignedAltitude(altStr As String) As String
        ' Blank or unparseable input is returned unchanged. Parsing is invariant, so callers must
        ' already have turned the decimal character into a period; 0 gives "+0".
        If String.IsNullOrWhiteSpace(altStr) Then Return altStr
        Dim altVal As Double
        If Not Double.TryParse(altStr, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, altVal) Then Return altStr
        Return If(altVal >= 0, "+", "-") & Math.Round(Math.Abs(altVal), 2).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub geotag_Click(sender As Object, e As EventArgs) Handles geotag.Click

        'Geotagging only enabled for geographic coordinates
        If Form1.Custom_CS Then
            ' With a custom coordinate system the handler stops here, so no temp files are created
            ' and exiftool never runs.
            MessageBox.Show("Geotagging only enabled for geographic coordinates. Export the coordinates to a CSV file instead.", "Info")
            Exit Sub
        End If

        ' The make is compared in lower case. DJI photos get pix4d-dji.config and the 15-column
        ' layout; FreeFly and others use pix4d.config.
        Dim isFreeFly As Boolean = Form1.make.ToLower = "freefly"
        Dim isDji As Boolean = Form1.make.ToLower = "dji"
        Dim configName = If(isDji, "pix4d-dji.config", "pix4d.config")

        Dim startPath = Application.StartupPath
        Dim configPath As String = System.IO.Path.Combine(startPath, configName)
        ' Used only by the FreeFly pass that removes existing XMP-Camera tags.
        Dim configPath_https As String = System.IO.Path.Combine(startPath, "pix4d_https.config")
        ' Both temp files sit in the startup folder and are deleted in the Finally block once
        ' exiftool has run.
        Dim temppath As String = System.IO.Path.Combine(startPath, "tmp.txt")
        Dim seq_file As String = System.IO.Path.Combine(startPath, "tmp_files.txt")

        'paths of all photos to geotag, including DJI sibling photos
        Dim muSiblings As New List(Of String)

        'write data to file from grid
        Using oWrite As New IO.StreamWriter(temppath, False)
            ' Header and row layouts must match column for column: 15 fields for DJI, 14 for
            ' FreeFly, 9 otherwise.
            If isDji Then
                oWrite.WriteLine("SourceFile,GPSLatitude,GPSLongitude,GPSALtitude," & 'gps info in pix4d.config format since config file contains structure
                                "XMP:GPSLatitude,XMP:GPSLongitude,XMP:GPSALtitude,XMP-Camera:GPSXYAccuracy,XMP-Camera:GPSZAccuracy,XMP-drone-dji:GpsLatitude,XMP-drone-dji:GpsLongitude,XMP-drone-dji:AbsoluteAltitude,XMP-drone-dji:RtkStdLon,XMP-drone-dji:RtkStdLat,XMP-drone-dji:RtkStdHgt")
            ElseIf isFreeFly Then
                oWrite.WriteLine("SourceFile,GPSLatitude,GPSLongitude,GPSALtitude," & 'gps info in pix4d.config format since config file contains structure
                                "XMP:GPSLatitude,XMP:GPSLongitude,XMP:GPSALtitude,XMP-Camera:GPSXYAccuracy,XMP-Camera:GPSZAccuracy,XMP-Camera:Yaw,XMP-Camera:Pitch,XMP-Camera:Roll,XMP-Camera:HorizCS,XMP-Camera:VertCS")
            Else
                oWrite.WriteLine("SourceFile,GPSLatitude,GPSLongitude,GPSALtitude," & 'gps info in pix4d.config format since config file contains structure
                                "XMP:GPSLatitude,XMP:GPSLongitude,XMP:GPSALtitude,XMP-Camera:GPSXYAccuracy,XMP-Camera:GPSZAccuracy")
            End If

            ' Column 3 is written as latitude and column 4 as longitude, matching the header
            ' order; column 6 fills every accuracy field.
            For i = 0 To DataGridView2.RowCount - 1
                Dim fn = CStr(DataGridView2(0, i).Value)
                Dim ex = CStr(DataGridView2.Rows(i).Cells(3).Value)
                Dim ey = CStr(DataGridView2.Rows(i).Cells(4).Value)
                Dim ez = CStr(DataGridView2.Rows(i).Cells(5).Value)
                Dim heo = CStr(DataGridView2.Rows(i).Cells(6).Value)
                If Form1.decimal_char <> "." Then
                    ex = ex.Replace(Form1.decimal_char, ".")
                    ey = ey.Replace(Form1.decimal_char, ".")
                    ez = ez.Replace(Form1.decimal_char, ".")
                    heo = heo.Replace(Form1.decimal_char, ".")
                End If
                'horizontal accuracy always in m so no conversion
                Dim ezSigned = SignedAltitude(ez)

                ' Only the drone-dji AbsoluteAltitude field gets the signed altitude; the GPS and
                ' XMP altitude fields get the plain value.
                If isDji Then
                    'DJI writes ellipsoid XMP + rtk_accuracy to same columns as GPS accuracy
                    oWrite.WriteLine(Form1.ResolvePhotoPath(fn) & "," & ex & "," & ey & "," & ez & "," &
                                ex & "," & ey & "," & ez & "," & heo & "," & heo & "," &
                                ex & "," & ey & "," & ezSigned & "," & heo & "," & heo & "," & heo)

                    'write sibling photos at the shifted position
                    'shift for exposure offset when photoEventIndex available
                    If Form1.msSiblings.ContainsKey(fn) Then
                        ' photoEventIndex maps a row to its event index when it has been filled;
                        ' otherwise the row index is used. The sibling's position is shifted by
                        ' the exposure offset for that photo pair.
                        Dim evtIdx = If(Form1.photoEventIndex.Count > 0, Form1.photoEventIndex(i), i)
                        For Each sibling In Form1.msSiblings(fn)
                            Dim offCoords = Form1.ShiftForExposureOffset({ex, ey, ez}, evtIdx, Form1.MsExposureOffsetSeconds(fn, sibling))
                            Dim sexS = offCoords(0), seyS = offCoords(1), sezS = offCoords(2)
                            Dim sezSs = SignedAltitude(sezS)
                            oWrite.WriteLine(Form1.ResolvePhotoPath(sibling) & "," & sexS & "," & seyS & "," & sezS & "," &
                                        sexS & "," & seyS & "," & sezS & "," & heo & "," & heo & "," &
                                        sexS & "," & seyS & "," & sezSs & "," & heo & "," & heo & "," & heo)
                            ' Siblings go into the file list before their main photo, which is
                            ' added after the branch for every row.
                            muSiblings.Add(Form1.ResolvePhotoPath(sibling))
                        Next
                    End If
                ElseIf isFreeFly Then
                    ' Hidden columns 8 to 10 are still read here; an empty cell becomes an empty
                    ' field.
                    Dim yaw = If(DataGridView2(8, i).Value IsNot Nothing, DataGridView2(8, i).Value.ToString(), "")
                    Dim pitch = If(DataGridView2(9, i).Value IsNot Nothing, DataGridView2(9, i).Value.ToString(), "")
                    Dim roll = If(DataGridView2(10, i).Value IsNot Nothing, DataGridView2(10, i).Value.ToString(), "")
                    If Form1.decimal_char <> "." Then
                        yaw = yaw.Replace(Form1.decimal_char, ".")
                        pitch = pitch.Replace(Form1.decimal_char, ".")
                        roll = roll.Replace(Form1.decimal_char, ".")
                    End If
                    ' A photo with no freeflyCS entry gets two empty fields, so the row keeps 14
                    ' columns.
                    Dim fcs = If(Form1.freeflyCS.ContainsKey(fn), Form1.freeflyCS(fn), New String() {"", ""})
                    oWrite.WriteLine(Form1.ResolvePhotoPath(fn) & "," & ex & "," & ey & "," & ez & "," &
                                    ex & "," & ey & "," & ez & "," & heo & "," & heo & "," &
                                    yaw & "," & pitch & "," & roll & "," & fcs(0) & "," & fcs(1))
                Else
                    oWrite.WriteLine(Form1.ResolvePhotoPath(fn) & "," & ex & "," & ey & "," & ez & "," &
                                    ex & "," & ey & "," & ez & "," & heo & "," & heo)
                End If
                muSiblings.Add(Form1.ResolvePhotoPath(fn))
            Next
        End Using

        'file list for exiftool's -@ argument file
        IO.File.WriteAllLines(seq_file, muSiblings)

        ' Counts main photos plus DJI siblings, i.e. the number of lines in the list file.
        Dim imgno As Integer = muSiblings.Count

        'progress bar settings
        ProgressBar1.Minimum = 0
        ' The exiftool calls' last two arguments follow one pattern: each start value is 100 × the
        ' sum of the earlier fractions (0/0.2, 20/0.5, 70/0.3 and 0/0.6, 60/0.4), and each set of
        ' fractions totals 1.
        ProgressBar1.Maximum = 100
        ProgressBar1.Visible = True
        ProgressBar1.Value = 0

        Try
            ' The order matters: the CSV pass writes the XMP values, and the last pass copies
            ' XMP-exif into the GPS group with latitude/longitude refs from Composite tags and
            ' altitude ref "above".
            If isFreeFly Then
                'FreeFly ships binary metadata with GPSXYAccuracy=0 which exiftool rejects as impossible
                'delete all XMP-Camera tags first then re-write clean values
                Dim photoArgs = " "
                ' The strip pass is given the quoted photo folders, joined by spaces, rather than
                ' the list file, so it affects every file in those folders.
                Dim quotedFolders = Form1.PhotoFolders.Select(Function(d) $"""{d}""")
                Dim photoList = String.Join(photoArgs, quotedFolders)
                RunExifTool($"-config ""{configPath_https}"" -XMP-Camera:all= -overwrite_original {photoList}", imgno, 0, 0.2)
                RunExifTool($"-config ""{configPath}"" -csv=""{temppath}"" -overwrite_original -@ ""{seq_file}""", imgno, 20, 0.5)
                RunExifTool($"""-GPS:all<XMP-exif:all"" ""-GPS:GPSLongitudeRef<Composite:GPSLongitudeRef"" ""-GPS:GPSLatitudeRef<Composite:GPSLatitudeRef"" -gpsaltituderef=above -overwrite_original -@ ""{seq_file}""", imgno, 70, 0.3)
            Else
                RunExifTool($"-config ""{configPath}"" -csv=""{temppath}"" -overwrite_original -@ ""{seq_file}""", imgno, 0, 0.6)
                RunExifTool($"""-GPS:all<XMP-exif:all"" ""-GPS:GPSLongitudeRef<Composite:GPSLongitudeRef"" ""-GPS:GPSLatitudeRef<Composite:GPSLatitudeRef"" -gpsaltituderef=above -overwrite_original -@ ""{seq_file}""", imgno, 60, 0.4)
            End If
            ' DoEvents lets the full bar paint before the modal message box appears.
            ProgressBar1.Value = 100
            Application.DoEvents()

            'exiftool returned success but never reported updated photos
            'means the Longitude/Latitude csv column names did not match what was specified in pix4d.config
            'and exiftool had nothing to work with — photos are geotagged but CS info is wrong
            If lastExifToolUpdatedCount = 0 Then
                ' Logged and shown as a warning, then the method returns; the Finally block still
                ' deletes the temp files, and is_geotagged stays unchanged.
                Logging.Logger.Error($"Geotagging wrote no changes: exiftool reported 0 files updated for {imgno} photos")
                MessageBox.Show("Geotagging finished but no photos were actually updated." & vbCrLf & vbCrLf &
                                "This usually means the coordinate columns in the photo list were empty - " &
                                "check that the coordinate system selected matches this mission's location, then try again. " &
                                "If the issue persists, please download the error log from the " &
                                $"{CStr(IIf(Form1.useUSSpelling, "Help Center", "Help Centre"))} and send it to us.",
                                "Geotagging Wrote No Changes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            'inform the user geotagging is done
            gtag = True

            ' These flags are set only when exiftool reported at least one updated file.
            Form1.is_geotagged = True
            VerityCloud.geotagged = True
            MessageBox.Show("Processing is finished. Your geotagged data is now ready for the next step in your workflow." & vbCrLf & vbCrLf &
                            $"Geotagged photos: {Form1.img_path}", "Geotagging Complete")

        Catch ex As Exception
            ' Any exception from the exiftool passes is logged and reported. The photos may
            ' already be partly changed, because each pass overwrites the originals.
            Logging.Logger.Error(ex)
            MessageBox.Show("Geotagging failed. If the issue persists, please download the error log from the " &
                            CStr(IIf(Form1.useUSSpelling, "Help Center", "Help Centre")) & " and send it to us", "Geotagging Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            'clean temp files even if an error occured before they were cleaned
            Try
                ' Each delete has its own Try, so failing to delete one file doesn't stop the
                ' other being deleted.
                IO.File.Delete(seq_file)
            Catch
            End Try
            Try
                IO.File.Delete(temppath)
            Catch
            End Try
            ProgressBar1.Visible = False
        End Try
    End Sub

    Private Sub geotg_form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only row 0's column 3 is checked. The one-second sleep blocks the UI thread before
        ' update_prjs runs.
        If DataGridView2.Rows(0).Cells(3).Value Is Nothing Then
            'wait for coordinates to complete processing before updating coordinates found after charting - most users will not run into this problem
            Threading.Thread.Sleep(1000)
            update_prjs()
        End If

        ' IIf evaluates both branches, so Base_station_frm.coords_label.Text is read even when the
        ' projection is WGS84.
        geotag_label.Text = "Coordinate System : " & IIf(Form1.Projection = "WGS84", "WGS84 Latitude/Longitude", Base_station_frm.coords_label.Text)
        geotag_lbl2.Text = "Height Reference: " & Form1.dat_name

        'show imu panel
        'should show imu for DJI flight logs or external IMU files valid for only fixedwings and gimbals

        If Not Camera_form.cameratype.SelectedItem.ToString.Contains("DJI") Then
            imu_panel.Visible = True
        Else
            imu_panel.Visible = False
        End If

        ' This second check can only show the panel, so it appears if either the selected item or
        ' the typed text lacks "DJI".
        If Not Camera_form.cameratype.Text.Contains("DJI") Then
            imu_panel.Visible = True
        End If

        'hide unneeded imu columns on the datagrid
        DataGridView2.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(254, 250, 240)
        ' Columns 8 to 10 are only hidden; geotag_Click still reads them for FreeFly photos.
        DataGridView2.Columns(1).Visible = False
        DataGridView2.Columns(2).Visible = False
        DataGridView2.Columns(8).Visible = False
        DataGridView2.Columns(9).Visible = False
        DataGridView2.Columns(10).Visible = False
        ' Header visual styles must be off for the header BackColor set above to take effect.
        DataGridView2.EnableHeadersVisualStyles = False

        'dont show chart axis lines
        Chart2.ChartAreas(0).AxisX.LineWidth = 0
        Chart2.ChartAreas(0).AxisY.LineWidth = 0
        'dont show axis labels
        Chart2.ChartAreas(0).AxisX.LabelStyle.Enabled = False
        Chart2.ChartAreas(0).AxisY.LabelStyle.Enabled = False
        'dont show grid lines and tick marks
        Chart2.ChartAreas(0).AxisX.MajorGrid.Enabled = False
        Chart2.ChartAreas(0).AxisY.MajorGrid.Enabled = False
        Chart2.ChartAreas(0).AxisX.MinorGrid.Enabled = False
        Chart2.ChartAreas(0).AxisY.MinorGrid.Enabled = False
        Chart2.ChartAreas(0).AxisX.MajorTickMark.Enabled = False
        Chart2.ChartAreas(0).AxisY.MajorTickMark.Enabled = False
        'set weight for all design borders
        Chart2.Series(0).BorderWidth = 6
        Chart2.Series(1).BorderWidth = 6

        'sync export ground targets button state with pre-ticked rows
        UpdateExportGroundButtonState()
    End Sub

    Private Sub imu_info_Click(sender As Object, e As EventArgs) Handles imu_info.Click
        MessageBox.Show("External IMU data can be imported to correct for the 3D vector (lever arm correction) for DJI M600, manned aircraft or other custom drones. DJI .DAT file converted to CSV, UGCS .tlm IMU file as well as plain text orientation data are accepted.", "Info")
    End Sub

    Private Sub reproj_info_Click(sender As Object, e As EventArgs) Handles reproj_info.Click
        MessageBox.Show("Change the coordinate system of the final results, datum or geoid models without re-processing the GPS data", "Info")
    End Sub

    Private Sub csv_info_Click(sender As Object, e As EventArgs) Handles csv_info.Click
        MessageBox.Show("Export the post processed camera coordinates to a comma separated CSV file to be imported in your photogrammetry processing software.", "Info")
    End Sub


    Private Sub chkpoints_info_Click(sender As Object, e As EventArgs) Handles chkpoints_info.Click
        MessageBox.Show("You can use the drone to collect check points by taking a photo on the ground. You need to tick the 'check points' box next to the ground photos before exporting their coordinates. Height of the selected coordinates will be adjusted to the ground level after exporting to txt file.", "Info")
    End Sub

    Private Sub geotag_info_Click(sender As Object, e As EventArgs) Handles geotag_info.Click
        MessageBox.Show("This will write the camera coordinates to the photo's header EXIF data.", "Info")
    End Sub

    Private Sub mapper_info_Click(sender As Object, e As EventArgs) Handles mapper_info.Click
        MessageBox.Show("Export the post processed camera coordinates to a KML file to be imported into visualisation software.", "Info")
    End Sub


    Private Sub Label35_Click(sender As Object, e As EventArgs) Handles Label35.Click

    End Sub
    Private Sub geotag_label_Click(sender As Object, e As EventArgs) Handles geotag_label.Click, geotag_lbl2.Click
        ' Either label runs the reproject button's handler, passing Nothing as sender and event
        ' args.
        reproject_btn_Click(Nothing, Nothing)
    End Sub
End Class
