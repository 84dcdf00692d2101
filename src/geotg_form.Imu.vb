' Applies roll, pitch and yaw from an attitude or telemetry log to the geotag records, parsing one
' of four file formats picked by the dialog's filter. The timestamped formats are converted to GPS
' seconds of week, sorted or scanned in order, and matched against the tsg values. Each match goes
' to Form1.apply_imu with that tsg index. The plain text format is matched by line order instead.
' IMU_Button.Tag serves as an applied flag, the geo_coords snapshot taken on entry is what the
' text-format path restores on failure, and reproject runs at the end.
Imports MathNet.Numerics.LinearAlgebra
Imports System.IO
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Math
Imports MathNet.Numerics

Partial Public Class geotg_form
    Inherits Form

    ''' <summary>
    ''' Does nothing unless DataGridView2 has rows. Visibility changes go through Control.Invoke, so
    ''' each runs on the thread that owns its control.
    ''' </summary>
    Private Sub add_imu()
        ' Snapshot taken before any correction is applied. geo_coords0 is the copy the text-format
        ' Catch restores into Form1.coords_geo, geo_coords and CS_form.geo_coords. The snapshot is
        ' taken even when the method then stops because corrections were already applied.
        Form1.coords_geo = CType(geo_coords.Clone, ArrayList)
        geo_coords0 = CType(geo_coords.Clone, ArrayList)

        Dim imu_ = New OpenFileDialog
        ' Tag "1" is set after a successful application and "0" after an abort, so a second import
        ' on top of already corrected coordinates is refused here.
        If IMU_Button.Tag = "1" Then
            MessageBox.Show("IMU corrections already applied.")
            Exit Sub
        End If
        ' The order of these filter pairs decides which FilterIndex (1 to 4) selects which parsing
        ' branch below, so reordering them changes which parser runs for a file.
        imu_.Filter = "DJI CSV Log converted from DAT file using CsvView|*.csv|UGCS telemetry file (*.tlm)|*.tlm|ID Lat Lng H Pitch Roll Yaw text file (*.txt)|*.txt|VectorNAV IMU canned format(*.csv)|*.csv"
        imu_.FileName = ""


        If DataGridView2.RowCount <> 0 Then
            imu_.Multiselect = True
            If imu_.ShowDialog = DialogResult.OK Then
                imu_panel.Invoke(Sub() imu_panel.Visible = False)
                PictureBox8.Invoke(Sub() PictureBox8.Visible = True)

                ' DJI CSV branch: the header row gives column positions by name, then every data
                ' row is split by hand using those positions.
                If imu_.FilterIndex = 1 Then
                    Dim cnt = 0
                    Dim ind_roll = -1
                    Dim ind_pitch = -1
                    Dim ind_yaw = -1
                    Dim ind_time = -1
                    Dim orig_date As New DateTime(1980, 1, 6, 0, 0, 0)
                    Dim list1 As New ArrayList
                    ' cnt is reset after each file but the ind_ positions are not, so positions
                    ' found in one file's header carry over to the next file.
                    For Each tmp_file In imu_.FileNames
                        Dim tmp_parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(tmp_file)
                        Using (tmp_parser)
                            tmp_parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                            tmp_parser.SetDelimiters(",")
                            Try
                                ' Only the first row is read as a header. A read error is
                                ' swallowed, which leaves the positions unset, so the file's rows
                                ' are skipped.
                                Dim tmp_row As String() = tmp_parser.ReadFields
                                For Each p In tmp_row
                                    ' A header mentioning VectorNav is rejected with a hint to
                                    ' choose the VectorNav filter, and the panels and Tag are
                                    ' reset before leaving.
                                    If p.Contains("VectorNav") Then
                                        MsgBox("Please select VectorNav file format from the file type and try again.", 4096, "Warning!")
                                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                                        imu_panel.Invoke(Sub() imu_panel.Visible = True)
                                        IMU_Button.Tag = "0"
                                        Exit Sub
                                    End If
                                    If p = "IMU_ATTI(0):roll" Then ind_roll = cnt
                                    If p = "IMU_ATTI(0):pitch" Then ind_pitch = cnt
                                    If p = "IMU_ATTI(0):yaw" Then ind_yaw = cnt
                                    If p = "GPS:dateTimeStamp" Then ind_time = cnt
                                    cnt += 1
                                Next
                            Catch
                            End Try
                        End Using
                        If Not (ind_roll = -1 Or ind_pitch = -1 Or ind_yaw = -1 Or ind_time = -1) Then
                            Dim str = File.ReadAllLines(tmp_file)
                            ' A leap-second value of zero is treated as unset, and 18 s is used
                            ' for the GPS minus UTC offset.
                            If Form1.leap_sec = 0 Then Form1.leap_sec = 18
                            For i = 1 To str.Length - 1
                                Dim tmp_roll = str(i).Split(",")(ind_roll)
                                Dim tmp_pitch = str(i).Split(",")(ind_pitch)
                                Dim tmp_yaw = str(i).Split(",")(ind_yaw)
                                Dim tmp_time = str(i).Split(",")(ind_time)
                                ' The strings are later converted to Double with the current
                                ' culture, so '.' is swapped for the local decimal separator
                                ' first.
                                If Form1.decimal_char <> "." Then
                                    tmp_time = tmp_time.Replace(".", Form1.decimal_char)
                                    tmp_roll = tmp_roll.Replace(".", Form1.decimal_char)
                                    tmp_pitch = tmp_pitch.Replace(".", Form1.decimal_char)
                                    tmp_yaw = tmp_yaw.Replace(".", Form1.decimal_char)
                                End If
                                ' Any row with an empty or NaN field among time, roll, pitch and
                                ' yaw is dropped.
                                If tmp_roll <> "" And tmp_pitch <> "" And tmp_yaw <> "" And tmp_time <> "" And tmp_roll <> "NaN" And tmp_pitch <> "NaN" And tmp_time <> "NaN" And tmp_yaw <> "NaN" Then
                                    ' The timestamp uses a T between date and time and a trailing
                                    ' Z. Replacing T with a space and removing Z makes it fit the
                                    ' exact pattern.
                                    tmp_time = tmp_time.Replace("T", " ")
                                    tmp_time = tmp_time.Replace("Z", "")
                                    Dim alldate = Date.ParseExact(tmp_time, "yyyy-M-d HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                                    Dim datec = alldate - orig_date
                                    ' Seconds since the GPS epoch plus leap seconds, divided by
                                    ' 604800 (one week), gives weeks. The integer part is the
                                    ' week, and the fraction times 604800 is seconds into that
                                    ' week. E.g. 604900 s + 18 = 604918, timet ≈ 1.0001984, week
                                    ' 1, seconds 118.
                                    Dim timet = (datec.TotalSeconds + Form1.leap_sec) / 604800
                                    Dim tmp_week = Int(timet)
                                    tmp_time = ((timet - tmp_week) * 604800).ToString
                                    Dim tmp_str = New String() {tmp_time, tmp_roll, tmp_pitch, tmp_yaw}
                                    list1.Add(tmp_str)
                                End If
                            Next
                        End If
                        cnt = 0
                    Next

                    Dim writer As StreamWriter = Nothing
                    Try
                        Dim min_time, max_time As Double
                        ' A position still at -1 means no file header named that column, so the
                        ' whole import is refused.
                        If ind_roll = -1 Or ind_pitch = -1 Or ind_yaw = -1 Or ind_time = -1 Then
                            PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                            imu_panel.Invoke(Sub() imu_panel.Visible = True)
                            IMU_Button.Tag = "0"
                            MsgBox("Invalid CSV file.", 4096, "Info")
                            Exit Sub
                        End If
                        Dim tmp, tmp1 As Double
                        Dim simil_count As Integer = -1
                        Dim list As New ArrayList
                        ' Records are sorted by time by binding them to SortGridView and sorting
                        ' its first column. The typed Double columns convert the strings with the
                        ' current culture, so the sort is numeric rather than textual.
                        Dim tab1 As New DataTable
                        tab1.Columns.Add("C1", GetType(Double))
                        tab1.Columns.Add("C2", GetType(Double))
                        tab1.Columns.Add("C3", GetType(Double))
                        tab1.Columns.Add("C4", GetType(Double))
                        For i = 0 To list1.Count - 1
                            tab1.Rows.Add(list1.Item(i)(0), list1.Item(i)(1), list1.Item(i)(2), list1.Item(i)(3))
                        Next
                        ' count1 is read before rebinding and is not used afterwards.
                        Dim count1 = SortGridView.RowCount
                        SortGridView.DataSource = tab1
                        SortGridView.Sort(SortGridView.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
                        list1.Clear()
                        For i = 0 To SortGridView.RowCount - 1
                            ' The grid's trailing new-row placeholder has no value and is skipped.
                            If SortGridView(0, i).Value IsNot Nothing Then
                                Dim tmp_time = SortGridView(0, i).Value.ToString
                                Dim tmp_roll = SortGridView(1, i).Value.ToString
                                Dim tmp_pitch = SortGridView(2, i).Value.ToString
                                Dim tmp_yaw = SortGridView(3, i).Value.ToString
                                Dim tmp_str = New String() {tmp_time, tmp_roll, tmp_pitch, tmp_yaw}
                                list1.Add(tmp_str)
                            End If
                        Next
                        min_time = Double.Parse(list1(0)(0))
                        ' max_time comes from the tenth record from the end. With fewer than ten
                        ' records the index is negative, and the exception ends in the Catch
                        ' below.
                        max_time = Double.Parse(list1(list1.Count - 10)(0))
                        imu_pnl.Invoke(Sub() imu_pnl.SetMaxTime(min_time, max_time))
                        ' Uses tsg's first and last items as its range. If that range lies wholly
                        ' outside the log's time range, nothing is applied.
                        If tsg(0) > max_time Or tsg(tsg.Count - 1) < min_time Then
                            PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                            imu_panel.Invoke(Sub() imu_panel.Visible = True)
                            IMU_Button.Tag = "0"
                            MsgBox("No time overlap, try importing the correct CSV file for this mission.", 4096, "Warning!")
                            Exit Sub
                        End If
                        ' imus.txt is created in the working directory, replacing any earlier file
                        ' (False means no append). Each line records one applied match.
                        writer = My.Computer.FileSystem.OpenTextFileWriter("imus.txt", False)
                        Dim ts_cnt = 0
                        For j = 0 To list1.Count - 2
                            Double.TryParse(list1(j)(0), tmp)
                            Double.TryParse(list1(j + 1)(0), tmp1)
                            ' Runs of equal times are spread out. With times 100, 100, 100, 101,
                            ' simil_count reaches 1, and at the change the records at positions 1
                            ' and 2 become 100.5 and 101. Each step is 1/(simil_count+1), and the
                            ' record at position 0 keeps 100.
                            If Abs(tmp1 - tmp) <= 0.00001 Then
                                simil_count += 1
                            ElseIf simil_count <> -1 Then
                                For jj = 0 To simil_count
                                    tmp = tmp + (1 / (simil_count + 1))
                                    list1(j - simil_count + jj)(0) = tmp
                                Next
                                simil_count = -1
                            End If
                        Next


                        ' Each tsg item is matched to the sorted log starting at ts_cnt. ts_cnt
                        ' only moves forward on a match, so the scan never revisits earlier
                        ' records.
                        For q = 0 To tsg.Count - 1
                            For j = ts_cnt To list1.Count - 1
                                ' ind is the record just before the first record at or after
                                ' tsg(q), i.e. the last earlier reading. At j = 0 the first record
                                ' itself is used.
                                Dim ind = IIf(j = 0, 0, j - 1)
                                Double.TryParse(list1(j)(0), tmp)
                                If tmp >= tsg(q) Then
                                    ' If the first later record is more than 10 s away, tsg(q)
                                    ' gets no correction. Because the list is ascending, no
                                    ' further record can pass this test, but the scan still
                                    ' continues to the end.
                                    If Not tmp - tsg(q) > 10 Then
                                        ts_cnt = j
                                        Double.TryParse(list1(ind)(3), Form1.fyaw)
                                        Double.TryParse(list1(ind)(2), Form1.fpitch)
                                        Double.TryParse(list1(ind)(1), Form1.froll)
                                        ' Records are stored as time, roll, pitch, yaw, so
                                        ' positions 3, 2 and 1 feed yaw, pitch and roll. q
                                        ' identifies which record apply_imu corrects.
                                        Form1.apply_imu(Form1.fyaw, Form1.fpitch, Form1.froll, q)
                                        ' Each line is written as yaw, pitch, roll, time and tsg
                                        ' index, in that order.
                                        writer.WriteLine(list1(ind)(3) & "," & list1(ind)(2) & "," & list1(ind)(1) & "," & list1(ind)(0) & "," & q.ToString)
                                        simil_count = 0
                                        Exit For
                                    End If
                                End If
                            Next
                        Next


                        IMU_Button.Tag = "1"
                        writer.Close()
                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                        MsgBox("Succesfully applied the IMU corrections.", 4096, "Info")
                        imu_pnl.Invoke(Sub() imu_pnl.Button1_Click(Nothing, Nothing))



                    Catch ex As Exception
                        ' The writer may still be open when an exception happens, so it is closed
                        ' before the error is shown.
                        If writer IsNot Nothing Then writer.Close()
                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                        MessageBox.Show(ex.ToString)
                        Exit Sub
                    End Try
                End If
                ' UGCS branch: the .tlm file is converted to CSV by the tlm2csv program in
                ' bin\UGCS through a batch file generated here.
                If imu_.FilterIndex = 2 Then
                    imu_.Multiselect = False
                    If Form1.leap_sec = 0 Then Form1.leap_sec = 18
                    Dim conv_file = imu_.FileName
                    Dim list As New ArrayList
                    Dim list2 As New ArrayList
                    Dim writer = My.Computer.FileSystem.OpenTextFileWriter("bin\UGCS\To.bat", False)
                    Dim bin = Application.StartupPath & "\bin\UGCS"
                    ' Switches the console code page to 1252 before the conversion command runs.
                    writer.WriteLine("chcp 1252>NUL")
                    ' The input path's % signs are doubled because a single % starts a variable in
                    ' batch files. Output goes to the bin folder, with out.txt given as the -l
                    ' argument.
                    writer.WriteLine("""" & bin + "\tlm2csv" & """ -f " + """" + conv_file.Replace("%", "%%") + """ -l """ + bin + "\out.txt"" -d """ + bin + """")
                    writer.Close()
                    Dim bin_dir As DirectoryInfo = New DirectoryInfo(bin)
                    Dim files() As String = bin_dir.GetFiles("*.csv").Select(Function(x As FileInfo) x.FullName).ToArray

                    ' Old CSV output is deleted first, so the CSV files found after conversion
                    ' come only from this run.
                    For Each dd In files
                        Kill(dd)
                    Next
                    ' Window style 0 hides the console, and True waits for the batch to finish
                    ' before the folder is read.
                    CreateObject("Wscript.shell").Run("bin\UGCS\To.bat", 0, True)
                    Dim files_out() As String = bin_dir.GetFiles("*.csv").Select(Function(x As FileInfo) x.FullName).ToArray

                    ' No CSV output is taken to mean the conversion failed, and the user is
                    ' pointed to the Java_home environment variable.
                    If files_out.Count = 0 Then
                        MessageBox.Show("Unable to convert telemetry log files, please set the Java_home environment variable in your computer and try again. Visit this page for insruction: https://confluence.atlassian.com/doc/setting-the-java_home-variable-in-windows-8895.html", "Warning!")
                        Exit Sub
                    End If
                    For Each ff In files_out
                        Dim str = File.ReadAllLines(ff)
                        ' The header line is skipped, and rows with any of the first four fields
                        ' empty are dropped.
                        For i = 1 To str.Length - 1
                            Dim tmp_ = str(i).Split(",")
                            If tmp_(0) <> "" And tmp_(1) <> "" And tmp_(2) <> "" And tmp_(3) <> "" Then
                                list.Add(str(i))
                            End If
                        Next
                    Next
                    Dim orig_date As New DateTime(1980, 1, 6, 0, 0, 0)
                    Dim datef As New DateTime
                    datef = datef.Now
                    ' The current UTC offset of this machine, taken once. Subtracting it treats
                    ' telemetry times as local time and turns them into UTC before the GPS week
                    ' conversion.
                    Dim utcDiff As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(datef)
                    For i = 0 To list.Count - 1
                        Dim alldate = Date.ParseExact(CStr(list(i).ToString.Split(",")(0).Replace("T", " ")), "yyyy-M-d HH:mm:ss.FFF", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                        alldate = alldate.Subtract(utcDiff)
                        Dim datec = alldate - orig_date
                        Dim timet = (datec.TotalSeconds + Form1.leap_sec) / 604800
                        Dim tmp_week = Int(timet)
                        Dim tmp_time = ((timet - tmp_week) * 604800)
                        ' list2 is flat, four entries per record: seconds of week, then CSV fields
                        ' 1, 2 and 3.
                        list2.Add(tmp_time)
                        list2.Add(list(i).ToString.Split(",")(1))
                        list2.Add(list(i).ToString.Split(",")(2))
                        list2.Add(list(i).ToString.Split(",")(3))
                        Dim tmp_width = 0
                    Next
                    Dim j As Integer = 0
                    Dim km As Double
                    Dim tmp As Double
                    Try
                        If Form1.decimal_char <> "." Then
                            Camera_form.RoverHeight.Text = Camera_form.RoverHeight.Text.Replace(".", Form1.decimal_char)
                        End If
                        Double.TryParse(Camera_form.RoverHeight.Text, km)
                        km += 0.03

                        ' Each tsg item is matched to the first record within 0.3 s, stepping by 4
                        ' so i always points at a record's time entry.
                        For q = 0 To tsg.Count - 1
                            For i = j To list2.Count - 1 Step 4
                                If Form1.decimal_char <> "." Then
                                    list2(i) = list2(i).ToString.Replace(".", Form1.decimal_char)
                                End If
                                Double.TryParse(list2(i), tmp)
                                ' Checked for every scanned record. If the tsg range lies wholly
                                ' outside the log, the method returns without a message, without
                                ' reproject, and without restoring the panels.
                                If tsg(0) > list2(list2.Count - 4) Or tsg(tsg.Count - 1) < list2(0) Then
                                    PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                                    writer.Close()
                                    Exit Sub
                                End If
                                ' Unlike the DJI branch, the match window is symmetric: a record
                                ' up to 0.3 s before or after tsg(q) is used directly.
                                If Abs(tmp - tsg(q)) < 0.3 Then
                                    ' The next search restarts 100 entries (25 records) back.
                                    ' Because 100 is a multiple of 4, j stays on a time entry.
                                    ' E.g. a match at i = 400 gives j = 300.
                                    j = Max(0, i - 100)
                                    If Form1.decimal_char <> "." Then
                                        list2(i + 1) = list2(i + 1).Replace(".", Form1.decimal_char)
                                        list2(i + 2) = list2(i + 2).Replace(".", Form1.decimal_char)
                                        list2(i + 3) = list2(i + 3).Replace(".", Form1.decimal_char)
                                    End If
                                    ' CSV fields 1, 2 and 3 are read as yaw, pitch and roll, in
                                    ' that order.
                                    Double.TryParse(list2(i + 1), Form1.fyaw)
                                    Double.TryParse(list2(i + 2), Form1.fpitch)
                                    Double.TryParse(list2(i + 3), Form1.froll)
                                    Form1.apply_imu(Form1.fyaw, Form1.fpitch, Form1.froll, q)

                                    Exit For
                                End If
                            Next
                        Next
                        IMU_Button.Tag = "1"
                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                    Catch ex As Exception
                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                        MessageBox.Show(ex.GetBaseException.ToString)
                        writer.Close()
                        IMU_Button.Tag = "0"
                        export.Invoke(Sub() export.Visible = True)
                        Exit Sub
                    End Try

                End If
            End If
            ' Text file branch: records are matched to photos by position, not by time.
            If imu_.FilterIndex = 3 Then
                imu_.Multiselect = False
                Try

                    Dim imu_file As String = imu_.FileName
                    Dim str() As String = IO.File.ReadAllLines(imu_file)
                    Dim str5 As String = ""
                    Dim list As New ArrayList

                    ' The line count, blank lines included, must equal DataGridView2's row count,
                    ' or the import stops before anything is applied.
                    If str.Length <> DataGridView2.RowCount Then
                        MsgBox("Number of IMU records does not match with the number of photos.", 4096, "Info")
                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                        export.Invoke(Sub() export.Visible = True)
                        imu_panel.Invoke(Sub() imu_panel.Visible = True)
                        IMU_Button.Tag = "0"
                        Exit Sub
                    End If
                    For i = 0 To str.Length - 1
                        Dim str2() As String
                        If str(i) <> "" Then
                            str5 = str(i)
123:
                            ' Each label-and-GoTo pair repeats its replacement until no double
                            ' space, tab or comma is left, so any run of separators becomes one
                            ' space. E.g. two tabs then a space become three spaces, then two,
                            ' then one.
                            str5 = Replace(str5, "  ", " ")
                            If (InStr(str5, "  ") <> 0) Then GoTo 123
456:
                            str5 = Replace(str5, vbTab, " ")
                            If (InStr(str5, vbTab) <> 0) Then GoTo 456
789:
                            str5 = Replace(str5, "  ", " ")
                            If (InStr(str5, "  ") <> 0) Then GoTo 789
999:
                            str5 = Replace(Replace(str5, ",", " "), "  ", " ")
                            If (InStr(str5, ",") <> 0 Or InStr(str5, "  ") <> 0) Then GoTo 999
                            ' Fields 4, 5 and 6 (counting from zero) are used. A line starting
                            ' with whitespace yields an empty first field, which shifts these
                            ' positions by one.
                            str2 = str5.Split(" ")
                            Dim roll = str2(4)
                            Dim pitch = str2(5)
                            Dim yaw = str2(6)
                            If Form1.decimal_char <> "." Then
                                yaw = yaw.Replace(".", Form1.decimal_char)
                                roll = roll.Replace(".", Form1.decimal_char)
                                pitch = pitch.Replace(".", Form1.decimal_char)
                            End If
                            ' Stored as yaw, roll, pitch, so below field 6 becomes fyaw, field 4
                            ' becomes fpitch and field 5 becomes froll.
                            list.Add(yaw)
                            list.Add(roll)
                            list.Add(pitch)

                        End If
                    Next
                    Dim jj = 0
                    ' jj counts only non-empty lines and is the record index handed to apply_imu.
                    ' A blank line therefore moves later rows to earlier indexes.
                    For i = 0 To list.Count - 1 Step 3
                        Double.TryParse(list(i), Form1.fyaw)
                        Double.TryParse(list(i + 1), Form1.fpitch)
                        Double.TryParse(list(i + 2), Form1.froll)
                        Form1.apply_imu(Form1.fyaw, Form1.fpitch, Form1.froll, jj)
                        jj = jj + 1
                    Next
                    IMU_Button.Tag = "1"
                    MsgBox("Successfully applied the IMU corrections.", 4096, "Info")


                Catch ex As Exception
                    PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                    export.Invoke(Sub() export.Visible = True)
                    ' Restores the coordinates saved on entry to all three holders, undoing any
                    ' corrections applied before the failure.
                    Form1.coords_geo = CType(geo_coords0.Clone, ArrayList)
                    geo_coords = CType(geo_coords0.Clone(), ArrayList)
                    CS_form.geo_coords = CType(geo_coords0.Clone(), ArrayList)
                    MessageBox.Show(ex.GetBaseException.ToString)
                    IMU_Button.Tag = "0"
                    Exit Sub

                End Try
            End If


            ' VectorNav branch: fixed columns give yaw (1), pitch (2), roll (3), time (63) and a
            ' second time value (65).
            If imu_.FilterIndex = 4 Then
                imu_.Multiselect = False
                Dim time_imu As Double
                Dim original_time As Double
                Dim orig_date As New DateTime(1980, 1, 6, 0, 0, 0)
                Dim list1 As New ArrayList
                For Each tmp_file In imu_.FileNames
                    Dim str = File.ReadAllLines(tmp_file)
                    Dim l As Boolean = True
                    If Form1.leap_sec = 0 Then Form1.leap_sec = 18
                    For i = 1 To str.Length - 1
                        Dim tmp_roll = str(i).Split(",")(3)
                        Dim tmp_pitch = str(i).Split(",")(2)
                        Dim tmp_yaw = str(i).Split(",")(1)
                        Dim tmp_time = str(i).Split(",")(63)
                        Dim tmp_imu_time = str(i).Split(",")(65)
                        If Form1.decimal_char <> "." Then
                            tmp_imu_time = tmp_imu_time.Replace(".", Form1.decimal_char)
                            tmp_time = tmp_time.Replace(".", Form1.decimal_char)
                            tmp_roll = tmp_roll.Replace(".", Form1.decimal_char)
                            tmp_pitch = tmp_pitch.Replace(".", Form1.decimal_char)
                            tmp_yaw = tmp_yaw.Replace(".", Form1.decimal_char)
                        End If
                        If tmp_roll <> "" And tmp_pitch <> "" And tmp_yaw <> "" And tmp_time <> "" And tmp_roll <> "NaN" And tmp_pitch <> "NaN" And tmp_time <> "NaN" And tmp_yaw <> "NaN" Then
                            Double.TryParse(tmp_imu_time, time_imu)
                            ' l marks the first valid row of each file, whose column 65 value
                            ' becomes the reference for that file.
                            If l = True Then
                                original_time = time_imu
                                l = False
                            End If
                            Dim time_imu_trimble As Double
                            Double.TryParse(tmp_time, time_imu_trimble)
                            ' The time is column 63 plus the change in column 65 since the
                            ' reference row, times 604800. E.g. a column-65 increase of 0.001 adds
                            ' 604.8 s.
                            time_imu_trimble += ((time_imu - original_time) * 604800)
                            Dim tmp_str = New String() {time_imu_trimble, tmp_roll, tmp_pitch, tmp_yaw}
                            list1.Add(tmp_str)
                        End If
                    Next
                Next

                ' Sorting, the ten-from-the-end max_time and the overlap check mirror the DJI
                ' branch. Matching has no 10 s limit and writes no imus.txt.
                Try
                    Dim min_time, max_time As Double
                    Dim tmp As Double
                    Dim list As New ArrayList
                    Dim tab1 As New DataTable
                    tab1.Columns.Add("C1", GetType(Double))
                    tab1.Columns.Add("C2", GetType(Double))
                    tab1.Columns.Add("C3", GetType(Double))
                    tab1.Columns.Add("C4", GetType(Double))
                    For i = 0 To list1.Count - 1
                        tab1.Rows.Add(list1.Item(i)(0), list1.Item(i)(1), list1.Item(i)(2), list1.Item(i)(3))
                    Next
                    Dim count1 = SortGridView.RowCount
                    SortGridView.DataSource = tab1
                    SortGridView.Sort(SortGridView.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
                    list1.Clear()
                    For i = 0 To SortGridView.RowCount - 1
                        If SortGridView(0, i).Value IsNot Nothing Then
                            Dim tmp_time = SortGridView(0, i).Value.ToString
                            Dim tmp_roll = SortGridView(1, i).Value.ToString
                            Dim tmp_pitch = SortGridView(2, i).Value.ToString
                            Dim tmp_yaw = SortGridView(3, i).Value.ToString
                            Dim tmp_str = New String() {tmp_time, tmp_roll, tmp_pitch, tmp_yaw}
                            list1.Add(tmp_str)
                        End If
                    Next
                    min_time = Double.Parse(list1(0)(0))
                    max_time = Double.Parse(list1(list1.Count - 10)(0))
                    imu_pnl.Invoke(Sub() imu_pnl.SetMaxTime(min_time, max_time))
                    If tsg(0) > max_time Or tsg(tsg.Count - 1) < min_time Then
                        PictureBox8.Invoke(Sub() PictureBox8.Visible = False)
                        imu_panel.Invoke(Sub() imu_panel.Visible = True)
                        IMU_Button.Tag = "0"
                        MsgBox("No time overlap. Try importing the correct CSV file for this mission.", 4096, "Warning!")
                        Exit Sub
                    End If

                    Dim ts_cnt = 0

                    For q = 0 To tsg.Count - 1
                        For j = ts_cnt To list1.Count - 1
                            Dim ind = IIf(j = 0, 0, j - 1)
                            Double.TryParse(list1(j)(0), tmp)
                            ' The first record at or after tsg(q) selects its predecessor however
                            ' far away it is, and ts_cnt moves forward to it.
                            If tmp >= tsg(q) Then
                                ts_cnt = j

                                Double.TryParse(list1(ind)(3), Form1.fyaw)
                                Double.TryParse(list1(ind)(2), Form1.fpitch)
                                Double.TryParse(list1(ind)(1), Form1.froll)
                                Form1.apply_imu(Form1.fyaw, Form1.fpitch, Form1.froll, q)

                                Exit For
                            End If

                        Next
                    Next

                    IMU_Button.Tag = "1"
                    PictureBox8.Invoke(Sub() PictureBox8.Visible = False)

                    MsgBox("Successfully applied the IMU corrections.", 4096, "Info")
                    imu_pnl.Invoke(Sub() imu_pnl.Button1_Click(Nothing, Nothing))
                Catch ex As Exception
                    PictureBox8.Invoke(Sub() PictureBox8.Visible = False)

                    imu_panel.Invoke(Sub() imu_panel.Visible = True)
                    IMU_Button.Tag = "0"
                    MessageBox.Show(ex.ToString)
                    Exit Sub
                End Try
            End If
            ' Reached whenever a branch finishes without leaving early. reproject runs with the
            ' corrected values, then the export and panel controls are shown again and PictureBox8
            ' is hidden.
            reproject()
            export.Invoke(Sub() export.Visible = True)
            imu_panel.Invoke(Sub() imu_panel.Visible = True)
            PictureBox8.Invoke(Sub() PictureBox8.Visible = False)

        End If
    End Sub
End Class
