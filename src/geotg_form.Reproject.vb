' Reprojects the photo positions in geo_coords into DataGridView2, fills geoid heights from an
' external tool, and exports the grid to a coordinate file and an info report. update_prjs starts
' reprojection. For a Japanese system it first runs each position through a script in WebBrowser1
' (to_jgd), then starts reproject on a background thread that writes columns 3 to 5 through
' Invoke. update_gsigeo2011 starts update_geo on a background thread, which passes the positions
' through i.dat, gs.bat and o.csv in the geoids folder to fill column 6. Both worker paths disable
' imu_panel before starting and re-enable it through Invoke. export_Click reads the grid and the
' shared fformat, fsep and projectionOrdering fields.
Imports System.IO
Partial Public Class geotg_form
    Inherits Form

    ''' <summary>
    ''' Shared geoid value written to column 6 by update_geo. A parsed value of 900 or more leaves
    ''' it unchanged, so that row repeats the last accepted value, or 0 if none has been accepted
    ''' yet.
    ''' </summary>
    Public Shared jgeoid As Double
    ''' <summary>
    ''' Compared with "EN" in export_Click. When it matches and the projection is not WGS84, column
    ''' 4 is written before column 3.
    ''' </summary>
    Public Shared projectionOrdering As String
#Region "apply base CRS"
    ''' <summary>
    ''' Requires an imported image folder (a non-empty grid), clears Form1.base_cs and then opens
    ''' CS_form modally.
    ''' </summary>
    Private Sub reproject_btn_Click(sender As Object, e As EventArgs) Handles reproject_btn.Click
        If DataGridView2.RowCount = 0 Then
            MessageBox.Show("Image folder is not imported yet.")
            Exit Sub
        End If
        Form1.base_cs = False
        CS_form.ShowDialog()
    End Sub
#End Region

    ''' <summary>
    ''' fformat picks the save dialog filter ("CSV" or "TXT"). fsep is the separator placed between
    ''' fields on every data line of both exported files. Both are read in export_Click after
    ''' separtor_form closes.
    ''' </summary>
    Public Shared fformat As String
    Public Shared fsep As String


    ''' <summary>
    ''' Packs decimal degrees into a DDDMMSS.ssss number: degrees, two-digit minutes, then seconds
    ''' rounded to four decimals and padded to two integer digits. It passes num and both packed
    ''' values to the runb script in WebBrowser1 and reads the results from the page elements yo and
    ''' xo. On success it returns a two-element Double array; on failure it returns the caught
    ''' Exception itself, so callers must test the type.
    ''' </summary>
    Function to_jgd(num As Integer, lt As Double, lg As Double) As Object
        Try
            'longitude
            Dim dg As Double = (lg - Int(lg)) * 60
            Dim dgi As Double = Int(dg)
            Dim dfi As String
            If dgi < 10 Then
                dfi = Convert.ToString(dgi)
                dfi = "0" & dfi
            Else
                dfi = Convert.ToString(dgi)
            End If
            Dim d2 As Double = (dg - dgi) * 60
            ' FormatNumber returns text rounded to four decimals. Assigning it back to a Double
            ' drops trailing zeros, so 4.3200 becomes 4.32.
            d2 = FormatNumber(d2, 4)
            Dim d22 As String
            If d2 < 10 Then
                d22 = Convert.ToString(d2)
                d22 = "0" & d22
            Else
                d22 = Convert.ToString(d2)
            End If
            Dim longs As String = Convert.ToString(Int(lg)) & dfi & d22
            dfi = ""
            d22 = ""

            'latitude
            Dim df As Double = (lt - Int(lt)) * 60
            dgi = Int(df)
            If dgi < 10 Then
                dfi = Convert.ToString(dgi)
                dfi = "0" & dfi
            Else
                dfi = Convert.ToString(dgi)
            End If
            d2 = df - dgi
            d2 = d2 * 60
            d2 = FormatNumber(d2, 4)
            If d2 < 10 Then
                d22 = Convert.ToString(d2)
                d22 = "0" & d22
            Else
                d22 = Convert.ToString(d2)
            End If
            Dim lati As String = Convert.ToString(Int(lt)) & dfi & d22
            Dim lati2 As Double
            ' TryParse leaves 0 when the packed text does not parse under the current culture.
            Double.TryParse(lati, lati2)
            Dim longs2 As Double
            Double.TryParse(longs, longs2)
            ' runb gets num, then the packed latitude, then the longitude. Double.Parse below
            ' throws on empty or non-numeric yo or xo values, and that exception is what the Catch
            ' returns.
            WebBrowser1.Document.InvokeScript("runb", New Object() {num, lati2, longs2})
            Dim htmlText As String = WebBrowser1.Document.GetElementById("yo").GetAttribute("value")
            Dim htmlText2 As String = WebBrowser1.Document.GetElementById("xo").GetAttribute("value")
            Return New Double() {Double.Parse(htmlText), Double.Parse(htmlText2)}
        Catch ex As Exception
            ' The exception is returned rather than thrown; update_prjs shows its text and stops.
            Return ex
        End Try
    End Function

    ''' <summary>
    ''' Runs on the background thread started by update_prjs. Each triple is converted by
    ''' Form1.coords_to_projected and rounded. Horizontal values get 3 decimals for projected
    ''' systems and 8 for WGS84; height gets 3 in both cases.
    ''' </summary>
    Private Sub reproject()
        Dim row As Integer = 0
        Dim a_ As New ArrayList
        Dim lt, lgd, hgt As Double
        Dim nk As Integer
        ' nk is read from Form1.Projection once, at the start. update_prjs may already have set
        ' Projection to "JGD", which gives 3 decimals.
        If Form1.Projection <> "WGS84" Then
            nk = 3
        Else
            nk = 8
        End If

        Dim cscoor(2) As Double
        Try
            ' geo_coords is read as longitude, latitude, height triples, one per grid row and in
            ' grid order. row advances once per triple.
            For m = 0 To geo_coords.Count - 1 Step 3
                lgd = geo_coords(m)
                lt = geo_coords(m + 1)
                hgt = geo_coords(m + 2)
                ' A zero latitude or longitude counts as a missing fix. The three slots are set to
                ' Nothing, which stores 0 in a Double array, and no transform is called.
                If lt = 0 Or lgd = 0 Then
                    cscoor.SetValue(Nothing, 1)
                    cscoor.SetValue(Nothing, 0)
                    cscoor.SetValue(Nothing, 2)
                Else
                    ' The returned array replaces cscoor. Its index 1 goes to column 3, index 0 to
                    ' column 4 and index 2 to column 5.
                    cscoor = Form1.coords_to_projected(lgd, lt, hgt)
                End If
                cscoor(1) = Math.Round(cscoor(1), nk, MidpointRounding.AwayFromZero)

                cscoor(0) = Math.Round(cscoor(0), nk, MidpointRounding.AwayFromZero)
                cscoor(2) = Math.Round(cscoor(2), 3, MidpointRounding.AwayFromZero)

                ' Invoke blocks until the UI thread has run the lambda, so the captured row and
                ' cscoor are read before the loop changes them. Grid cells are only touched on the
                ' UI thread.
                DataGridView2.Invoke(New Action(Sub()
                                                  DataGridView2.Item(3, row).Value = cscoor(1)
                                                  DataGridView2.Item(4, row).Value = cscoor(0)
                                                  DataGridView2.Item(5, row).Value = cscoor(2)
                                              End Sub))
                row += 1
            Next
            ' The panel is enabled again only after every row has been written. The catch path
            ' clears the remaining rows, shows the error and enables the panel as well.
            imu_panel.Invoke(New Action(Sub() imu_panel.Enabled = True))
        Catch ex As Exception
            ' row still points at the first triple not yet written, so the loop below clears from
            ' there to the last grid row.
            Logging.Logger.Error(ex, "reproject: coordinate transform failed - remaining photo rows have no coordinates")
            imu_panel.Invoke(New Action(Sub()
                                            For r = row To DataGridView2.RowCount - 1
                                                DataGridView2.Item(3, r).Value = Nothing
                                                DataGridView2.Item(4, r).Value = Nothing
                                                DataGridView2.Item(5, r).Value = Nothing
                                            Next
                                            imu_panel.Enabled = True
                                            MessageBox.Show(ex.Message, "Error")
                                        End Sub))
        End Try
    End Sub
    ''' <summary>
    ''' Resets Form1's geoid counters and loads the geoid model unless ellipsoid height is chosen;
    ''' both the Japanese and the English name are checked. With grid rows present, it runs the
    ''' optional JGD conversion and starts reproject. It then relabels Base_station_frm and the grid
    ''' headers for geographic or projected coordinates.
    ''' </summary>
    Sub update_prjs()
        Form1.geo_cnt = 0
        Form1.geoid_0 = 0.0
        If Form1.geoid_name <> "楕円体高" And Form1.geoid_name <> "Ellipsoid" Then
            Form1.define_geoid()
        End If
        If DataGridView2.RowCount <> 0 Then

            ' For a Japanese projection, each triple goes through to_jgd with Form1.UTM_zone, in
            ' order, into jgdlst. The first failure shows its message and leaves without starting
            ' reproject or changing labels.
            If CS_form.selected_global_proiection.Text.Contains("Japan") Then
                jgdlst.Clear()
                Dim ltd, lgd As Double
                Dim cscoor(1) As Double
                For m = 0 To geo_coords.Count - 1 Step 3
                    lgd = geo_coords(m)
                    ltd = geo_coords(m + 1)
                    Dim res = to_jgd(Form1.UTM_zone, ltd, lgd)
                    ' to_jgd returns an Exception on failure, so any result that is not an array
                    ' is treated as an error.
                    If Not TypeOf res Is Array Then
                        MessageBox.Show(res.ToString, "Error")
                        Exit Sub
                    End If
                    cscoor = res
                    jgdlst.Add(cscoor)
                Next
                ' Set before reproject starts, so reproject rounds to 3 decimals and export_Click
                ' treats the output as projected.
                Form1.Projection = "JGD"
            End If

            ' imu_panel is disabled before Start; reproject re-enables it when it finishes or
            ' fails.
            Dim tr As New System.Threading.Thread(AddressOf reproject)
            tr.IsBackground = True 'バックグラウンドスレッドに設定
            tr.SetApartmentState(Threading.ApartmentState.STA) '単一スレッドアパートに設定
            imu_panel.Enabled = False
            tr.Start()
        End If

        ' Geographic labels are used when a base datum is loaded or no custom system is set. A
        ' datum in Cartesian format shows X, Y, Z instead. This block runs on the UI thread right
        ' after the worker starts, not after it ends.
        Dim geo As Boolean = Base_station_frm.datum IsNot Nothing
        If geo Or Form1.Custom_CS = False Then
            Select Case If(Base_station_frm.datum IsNot Nothing, Base_station_frm.datum.Format, DatumFormat.Geographic)
                Case DatumFormat.Cartesian
                    Base_station_frm.Label11.Text = "X"
                    Base_station_frm.Label10.Text = "Y"
                    Base_station_frm.Label14.Text = "Z"
                Case Else
                    Base_station_frm.Label11.Text = "Latitude"
                    Base_station_frm.Label10.Text = "Longitude"
                    Base_station_frm.Label14.Text = "Height"
            End Select
            Base_station_frm.dd.Enabled = True
            Base_station_frm.DMS.Enabled = True
            ' Header renaming is skipped while Form1.DataGridView1 has no columns. The projected
            ' branch below changes only DataGridView2's headers.
            If Form1.DataGridView1.Columns.Count > 0 Then
                Form1.DataGridView1.Columns(1).HeaderCell.Value = "Latitude"
                Form1.DataGridView1.Columns(2).HeaderCell.Value = "Longitude"
                DataGridView2.Columns(3).HeaderCell.Value = "Latitude"
                DataGridView2.Columns(4).HeaderCell.Value = "Longitude"
                Mark_Points.DataGridView1.Columns(1).HeaderCell.Value = "Latitude"
                Mark_Points.DataGridView1.Columns(2).HeaderCell.Value = "Longitude"
            End If
        Else
            Base_station_frm.dd.Enabled = False
            Base_station_frm.DMS.Enabled = False
            Base_station_frm.Label11.Text = "Northing"
            Base_station_frm.Label10.Text = "Easting"
            DataGridView2.Columns(3).HeaderCell.Value = "Northing"
            DataGridView2.Columns(4).HeaderCell.Value = "Easting"
        End If
    End Sub

    ''' <summary>
    ''' Holds the gs.bat process started by update_geo.
    ''' </summary>
    Private WithEvents JProcess As Process
    ''' <summary>
    ''' Runs on the thread started by update_gsigeo2011. It writes one fixed-layout line per triple
    ''' to geoids\i.dat and runs gs.bat hidden in the geoids folder, waiting for it to end. It then
    ''' reads geoids\o.csv and puts each non-blank line's geoid value into column 6 of successive
    ''' grid rows.
    ''' </summary>
    Sub update_geo()
        Dim path As String = My.Application.Info.DirectoryPath & "\geoids\GSIGEO2011.asc"
        Dim path2 As String = Application.StartupPath & "\geoids"

        Dim longg As Double
        Dim latt As Double
        Dim outputst As String
        Dim dms_lg As String
        Dim dms_lt As String

        Dim objWriter_geoid As New System.IO.StreamWriter(path2 & "\i.dat", False, System.Text.Encoding.Default)
        With objWriter_geoid
            For i = 0 To geo_coords.Count - 1 Step 3
                longg = geo_coords(i)
                latt = geo_coords(i + 1)
                ' Same degree, minute and second packing as to_jgd, done here for longitude and
                ' then latitude.
                Dim DG As Double = (longg - Int(longg)) * 60
                Dim DGI As Double = Int(DG)
                Dim dfi As String
                If DGI < 10 Then
                    dfi = Convert.ToString(DGI)
                    dfi = "0" & dfi
                Else
                    dfi = Convert.ToString(DGI)
                End If
                Dim d2 As Double = (DG - DGI) * 60
                d2 = FormatNumber(d2, 4)
                Dim d22 As String
                If d2 < 10 Then
                    d22 = Convert.ToString(d2)
                    d22 = "0" & d22
                Else
                    d22 = Convert.ToString(d2)
                End If
                dms_lg = Convert.ToString(Int(longg)) & dfi & d22
                dfi = ""
                d22 = ""
                Dim DG2 As Double = (latt - Int(latt)) * 60
                DGI = Int(DG2)
                If DGI < 10 Then
                    dfi = Convert.ToString(DGI)
                    dfi = "0" & dfi
                Else
                    dfi = Convert.ToString(DGI)
                End If
                d2 = (DG2 - DGI) * 60
                d2 = FormatNumber(d2, 4)
                If d2 < 10 Then
                    d22 = Convert.ToString(d2)
                    d22 = "0" & d22
                Else
                    d22 = Convert.ToString(d2)
                End If
                dms_lt = Convert.ToString(Int(latt)) & dfi & d22
                ' The fractional seconds are right-padded to four digits so each line keeps the
                ' same layout. For example, "1394504.32" becomes "1394504.3200".
                Dim rr2 As String = dms_lt.Split(".")(1)
                If rr2.Length = 1 Then rr2 = rr2 & "000"
                If rr2.Length = 2 Then rr2 = rr2 & "00"
                If rr2.Length = 3 Then rr2 = rr2 & "0"
                Dim rr1 As String = dms_lg.Split(".")(1)
                If rr1.Length = 1 Then rr1 = rr1 & "000"
                If rr1.Length = 2 Then rr1 = rr1 & "00"
                If rr1.Length = 3 Then rr1 = rr1 & "0"
                dms_lt = dms_lt.Split(".")(0) & "." & rr2
                dms_lg = dms_lg.Split(".")(0) & "." & rr1
                ' Each input line carries dms_lt, built from latt, before dms_lg, built from
                ' longg.
                outputst = " 0             test-0    " & dms_lt & "   " & dms_lg
                objWriter_geoid.WriteLine(outputst)
            Next
        End With
        objWriter_geoid.Close()
        Dim npsi As Integer = 0
        Dim j As New ProcessStartInfo
        j.WorkingDirectory = path2
        j.FileName = "gs.bat"
        j.WindowStyle = ProcessWindowStyle.Hidden
        JProcess = Process.Start(j)
        ' WaitForExit blocks this worker thread until the batch ends, so o.csv is read only after
        ' gs.bat has finished.
        If JProcess.HasExited = False And JProcess IsNot Nothing Then JProcess.WaitForExit()
        If JProcess.HasExited = False Then JProcess.Kill()
        Dim gmat() As String = System.IO.File.ReadAllLines(path2 & "\o.csv")
        Dim geoid As Double
        Dim pic As String
        Dim ptk As Double
        ' o.csv lines are matched to grid rows by position. npsi advances only on non-blank lines,
        ' so blank lines do not shift the rows.
        For k = 0 To gmat.Length - 1
            ptk = geo_coords(3 * k + 2)
            pic = gmat(k)
            If pic <> "" Then
                ' Runs of spaces are collapsed to single spaces so Split gives fixed positions;
                ' index 5 is read as the geoid value.
                While (InStr(pic, "  ")) <> 0
                    pic = Replace(pic, "  ", " ")
                End While
                Dim mt() As String = pic.Split(" ")
                ' The dot is swapped for Form1.decimal_char so TryParse reads the value under the
                ' current culture.
                If Form1.decimal_char <> "." Then mt(5) = mt(5).Replace(".", Form1.decimal_char)
                Double.TryParse(mt(5), geoid)
                ' A failed TryParse sets geoid to 0, which passes this test and is stored. Values
                ' of 900 or more are ignored.
                If geoid < 900 Then jgeoid = geoid
                DataGridView2.Invoke(New Action(Sub() DataGridView2.Item(6, npsi).Value = jgeoid))
                npsi += 1
            End If
        Next

        ' Hides the busy indicator and re-enables the panel on the UI thread once every line is
        ' done.
        PictureBox8.Invoke(New Action(Sub()
                                          PictureBox8.Visible = False
                                          imu_panel.Enabled = True
                                      End Sub))
        Exit Sub
    End Sub
    ''' <summary>
    ''' Shows PictureBox8 as a busy indicator, disables imu_panel and starts update_geo on a
    ''' background STA thread. update_geo hides the indicator and re-enables the panel.
    ''' </summary>
    Sub update_gsigeo2011()
        PictureBox8.Visible = True
        Dim tr As New System.Threading.Thread(AddressOf update_geo)
        tr.IsBackground = True 'バックグラウンドスレッドに設定
        tr.SetApartmentState(Threading.ApartmentState.STA) '単一スレッドアパートに設定
        imu_panel.Enabled = False
        tr.Start()

    End Sub

    ''' <summary>
    ''' Shows separtor_form, asks for a file name, then writes two files. The chosen file gets one
    ''' line per grid row, followed by one line for each entry in Form1.msSiblings. The companion
    ''' _info.txt gets a report header and a second table. Values written from grid cells get "." as
    ''' the decimal point whatever the culture.
    ''' </summary>
    Private Sub export_Click(sender As Object, e As EventArgs) Handles export.Click

        separtor_form.showProjectionOrdering = If(Form1.Projection = "WGS84", False, True)
        separtor_form.ShowDialog()

        Dim i As Integer
        Dim easting As Double
        Dim northing As Double
        Dim Elevation As Double
        Dim Easting_accuracy As Double
        Dim Northing_accuracy As Double
        Dim Elevation_accuracy As Double
        Dim westLabel As String
        Dim northLabel As String
        Dim decimal_delta As Integer
        Dim ONnEA As Boolean = False

        If fformat = "CSV" Then
            SaveFileDialog1.Filter = "CSV File|*.csv"
        End If
        If fformat = "TXT" Then
            SaveFileDialog1.Filter = "TXT File|*.txt"
        End If
        SaveFileDialog1.Title = "Save Image GPS File"
        SaveFileDialog1.FileName = ""
        ' Projected output uses 3 decimals and Northing/Easting labels; WGS84 uses 8 decimals and
        ' Lat/Long. ONnEA can only become true in the projected case.
        If Form1.Projection <> "WGS84" Then
            northLabel = "Northing"
            westLabel = "Easting"
            decimal_delta = 3
            ONnEA = (projectionOrdering = "EN")
        Else
            northLabel = "Lat"
            westLabel = "Long"
            decimal_delta = 8
        End If
        Try
            If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Using write_file2 As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(SaveFileDialog1.FileName, False)
                ' The info file name is the chosen name minus its last four characters plus
                ' "_info.txt", so "flight.csv" gives "flight_info.txt".
                Using write_file As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(SaveFileDialog1.FileName.Substring(0, SaveFileDialog1.FileName.Length - 4) & "_info.txt", False)

                Dim ct As Integer = Form1.photo_ori.Count

                For i = 0 To DataGridView2.RowCount - 1
                    Dim imgName = CStr(DataGridView2.Item(0, i).Value)

                    ' With ONnEA, column 4 is written first and column 3 second; otherwise the
                    ' order is column 3, then column 4. FormatNumber rounds to decimal_delta and
                    ' the text converts back to Double.
                    easting = FormatNumber(DataGridView2.Item(If(ONnEA, 4, 3), i).Value, decimal_delta,,, )
                    northing = FormatNumber(DataGridView2.Item(If(ONnEA, 3, 4), i).Value, decimal_delta,,, )

                    Elevation = FormatNumber(DataGridView2.Item(5, i).Value, 3,,, )

                    Dim object_west As String = Convert.ToString(easting)
                    Dim object_north As String = Convert.ToString(northing)
                    Dim object_elev As String = Convert.ToString(Elevation)

                    ' Convert.ToString follows the current culture, so its decimal separator is
                    ' replaced with "." for the file.
                    If Form1.decimal_char <> "." Then
                        object_west = object_west.Replace(Form1.decimal_char, ".")
                        object_north = object_north.Replace(Form1.decimal_char, ".")
                        object_elev = object_elev.Replace(Form1.decimal_char, ".")
                    End If
                    ' Column 6 supplies both horizontal accuracies. Example with is_feet: 0.05 /
                    ' 0.3048 = 0.16404..., rounded to 0.164.
                    Easting_accuracy = FormatNumber(DataGridView2.Item(6, i).Value, 2,,, )
                    Northing_accuracy = FormatNumber(DataGridView2.Item(6, i).Value, 2,,, )
                    If Form1.is_feet Then
                        Easting_accuracy /= 0.3048
                        Northing_accuracy /= 0.3048
                    End If
                    Easting_accuracy = Math.Round(Easting_accuracy, 3, MidpointRounding.AwayFromZero)
                    Northing_accuracy = Math.Round(Northing_accuracy, 3, MidpointRounding.AwayFromZero)

                    Dim yaw_text As String = If(DataGridView2.Item(8, i).Value IsNot Nothing, DataGridView2.Item(8, i).Value.ToString(), "")
                    Dim pitch_text As String = If(DataGridView2.Item(9, i).Value IsNot Nothing, DataGridView2.Item(9, i).Value.ToString(), "")
                    Dim roll_text As String = If(DataGridView2.Item(10, i).Value IsNot Nothing, DataGridView2.Item(10, i).Value.ToString(), "")

                    If Form1.decimal_char <> "." Then
                        yaw_text = yaw_text.Replace(Form1.decimal_char, ".")
                        pitch_text = pitch_text.Replace(Form1.decimal_char, ".")
                        roll_text = roll_text.Replace(Form1.decimal_char, ".")
                    End If
                    write_file2.WriteLine(imgName & fsep & object_west & fsep &
                                          object_north & fsep & object_elev & fsep &
                                          Easting_accuracy.ToString() & fsep &
                                          Northing_accuracy.ToString() & fsep &
                                          yaw_text & fsep &
                                          pitch_text & fsep &
                                          roll_text)


                    ' Each sibling gets its own line right after its parent. Its position is the
                    ' parent's columns 3 to 5, shifted by the exposure offset between the two
                    ' names. baseIdx comes from Form1.photoEventIndex when that has entries,
                    ' otherwise from the grid row.
                    If Form1.msSiblings.ContainsKey(imgName) Then
                        Dim baseIdx = If(Form1.photoEventIndex.Count > 0, Form1.photoEventIndex(i), i)

                        Dim basePos = {CellText(3, i), CellText(4, i), CellText(5, i)}
                        For Each siblingName In Form1.msSiblings(imgName)
                            Dim shifted = Form1.ShiftForExposureOffset(basePos, baseIdx, Form1.MsExposureOffsetSeconds(imgName, siblingName))
                            ' A sibling with no EXIF entry gets blanks. Items 1 to 3 of its row
                            ' fill the last three fields, where the parent line has yaw, pitch and
                            ' roll.
                            Dim sibExifRow = If(Form1.msExifData.ContainsKey(siblingName), Form1.msExifData(siblingName), {"", "", "", ""})
                            ' shifted is reordered by ONnEA the same way as the parent's columns.
                            write_file2.WriteLine(siblingName & fsep & If(ONnEA, shifted(1), shifted(0)) & fsep & If(ONnEA, shifted(0), shifted(1)) & fsep & shifted(2) & fsep & Easting_accuracy.ToString() & fsep & Northing_accuracy.ToString() & fsep & sibExifRow(1) & fsep &
                                            sibExifRow(2) & fsep & sibExifRow(3))
                        Next
                    End If
                Next

                write_file.WriteLine("#####################################################################" & vbCrLf)
                ' Lists every flight log when Form1.flightReportLines has entries, otherwise the
                ' single AircraftLog text.
                If Form1.flightReportLines IsNot Nothing AndAlso Form1.flightReportLines.Count > 0 Then
                    For Each flightLine In Form1.flightReportLines
                        write_file.WriteLine("PPK Log File: " & flightLine & vbCrLf)
                    Next
                Else
                    write_file.WriteLine("PPK Log File: " & Form1.AircraftLog.Text & vbCrLf)
                End If
                write_file.WriteLine("Base station Log File: " & Base_station_frm.BaseLog.Text & vbCrLf)
                write_file.WriteLine(Form1.time_label_gps.Text & vbCrLf)
                write_file.WriteLine("Coordinate system:" & geotag_label.Text & " " & vbCrLf)
                write_file.WriteLine("Processing date: " & DateTime.Now.ToString & vbCrLf)
                write_file.WriteLine("Base Coordinates: " & Base_station_frm.N_cs.Text & " " & Base_station_frm.E_cs.Text & " " & Base_station_frm.H_cs.Text & vbCrLf)
                write_file.WriteLine("Antenna Model: " & Base_station_frm.ant_type.Text & vbCrLf &
                                     "Antenna Phase Center: " & Base_station_frm.apc_text.Text & vbCrLf &
                                     "Antenna Height (ARP) : " & Base_station_frm.BaseHeight.Text & vbCrLf)
                write_file.WriteLine("#####################################################################" & vbCrLf)
                write_file.WriteLine("Image_Name " & northLabel & " " & westLabel & " Elevation " & northLabel & "_accuracy " & westLabel & "_accuracy " & "elevation_accuracy" & " Yaw Pitch Roll" & vbCrLf)

                ' Second table, in the same row order as the main file. Elevation uses
                ' decimal_delta instead of 3, a third accuracy column comes from column 6, and no
                ' sibling lines are written.
                For i = 0 To DataGridView2.RowCount - 1
                    Dim imgName = CStr(DataGridView2.Item(0, i).Value)

                    easting = FormatNumber(DataGridView2.Item(If(ONnEA, 4, 3), i).Value, decimal_delta,,, )
                    northing = FormatNumber(DataGridView2.Item(If(ONnEA, 3, 4), i).Value, decimal_delta,,, )
                    Elevation = FormatNumber(DataGridView2.Item(5, i).Value, decimal_delta,,, )
                    Easting_accuracy = FormatNumber(DataGridView2.Item(6, i).Value, 2,,, ) ' 2 decimal places.
                    Northing_accuracy = FormatNumber(DataGridView2.Item(6, i).Value, 2,,, )
                    Elevation_accuracy = FormatNumber(DataGridView2.Item(6, i).Value, 2,,, )
                    If Form1.is_feet Then
                        Easting_accuracy /= 0.3048
                        Northing_accuracy /= 0.3048
                        Elevation_accuracy /= 0.3048
                    End If
                    Easting_accuracy = Math.Round(Easting_accuracy, 3, MidpointRounding.AwayFromZero)
                    Northing_accuracy = Math.Round(Northing_accuracy, 3, MidpointRounding.AwayFromZero)
                    Elevation_accuracy = Math.Round(Elevation_accuracy, 3, MidpointRounding.AwayFromZero)

                    ' Columns 8, 9 and 10 are written after the accuracies, with the decimal
                    ' separator replaced by "." as in the main file.
                    Dim object_west As String = If(DataGridView2.Item(8, i).Value IsNot Nothing, DataGridView2.Item(8, i).Value.ToString(), "")
                    Dim object_north As String = If(DataGridView2.Item(9, i).Value IsNot Nothing, DataGridView2.Item(9, i).Value.ToString(), "")
                    Dim object_elev As String = If(DataGridView2.Item(10, i).Value IsNot Nothing, DataGridView2.Item(10, i).Value.ToString(), "")

                    If Form1.decimal_char <> "." Then
                        object_west = object_west.Replace(Form1.decimal_char, ".")
                        object_north = object_north.Replace(Form1.decimal_char, ".")
                        object_elev = object_elev.Replace(Form1.decimal_char, ".")
                    End If


                    write_file.WriteLine(imgName & fsep & Convert.ToString(easting) & fsep & Convert.ToString(northing) & fsep & Convert.ToString(Elevation) & fsep & Convert.ToString(Easting_accuracy) & fsep & Convert.ToString(Northing_accuracy) & fsep & Convert.ToString(Elevation_accuracy) & fsep & object_west & fsep & object_north & fsep & object_elev)

                Next
                write_file2.Close()
                write_file.Close()
                End Using
                End Using
                ' Explorer's /select switch opens the folder with the file highlighted. A failure
                ' to launch it is ignored.
                If MessageBox.Show($"Photo coordinates file saved to:{Environment.NewLine}{SaveFileDialog1.FileName}{Environment.NewLine}{Environment.NewLine}Would you like to open the containing folder?", "Export Complete", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    Try
                        Process.Start("explorer.exe", $"/select,""{SaveFileDialog1.FileName}""")
                    Catch
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Errors from the dialog or the writing show the innermost exception; any file already
            ' opened is closed by its Using block.
            MessageBox.Show(ex.GetBaseException().ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by reproject, update_prjs and update_geo, each of which steps through it in threes.
    ''' update_geo also expects o.csv line k to belong to triple k.
    ''' </summary>
    Public Shared geo_coords As New ArrayList
    ''' <summary>
    ''' Filled by update_prjs, one entry per triple in order, with the two-element arrays returned
    ''' by to_jgd.
    ''' </summary>
    Public Shared jgdlst As ArrayList

End Class
