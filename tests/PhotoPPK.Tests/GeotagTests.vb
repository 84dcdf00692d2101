Imports System.IO
Imports System.Reflection

Public Class GeotagTests
    Implements IClassFixture(Of StandInService)

    Shared Sub Log(s As String)
        File.AppendAllText("/tmp/photo2t/log.txt", s & vbLf)
    End Sub

    Shared Sub AnswerFile(ParamArray paths As String())
        Ui.Answer("DialogForm", Sub(f)
                                    Dim fd = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                                    Log("dialog owner " & fd.GetType().Name)
                                    If TypeOf fd Is FolderBrowserDialog Then
                                        CType(fd, FolderBrowserDialog).SelectedPath = paths(0)
                                        f.DialogResult = DialogResult.OK
                                        Return
                                    End If
                                    Dim box = CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fd), ComboBox)
                                    box.Text = If(paths.Length = 1, paths(0), String.Join(" ", paths.Select(Function(p) """" & p & """")))
                                    CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fd), Button).PerformClick()
                                End Sub)
    End Sub

    Shared Sub ClickLater(c As Control)
        Ui.Run(Sub() c.BeginInvoke(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})))
    End Sub

    Shared Sub WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim until = Date.Now.AddSeconds(seconds)
        Dim ok = False
        Do
            Ui.Run(Sub() ok = cond())
            If ok Then Return
            Threading.Thread.Sleep(100)
        Loop While Date.Now < until
        Throw New TimeoutException(String.Join("|", Ui.Shown))
    End Sub

    Shared Sub Click(c As Control)
        Ui.Run(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty}))
    End Sub

    <Fact>
    Public Sub Explore()
        Using fl As New TestFlight()
            Dim f As Form1 = Nothing, b As Base_station_frm = Nothing, g As geotg_form = Nothing
            Ui.Run(Sub()
                       f = My.MyProject.Forms.Form1
                       f.Show()
                       b = My.MyProject.Forms.Base_station_frm
                   End Sub)
            AnswerFile(fl.RoverObs)
            Ui.Run(Sub() f.ImportLogButton.PerformClick())
            ClickLater(f.ImportBaseButton)
            WaitFor(Function() b.Visible)
            Ui.Run(Sub() b.rinex_radio.Checked = True)
            AnswerFile(fl.BaseObs)
            ClickLater(b.OpenBase)
            WaitFor(Function() b.BaseLog.Text <> "" AndAlso Not b.PictureBox1.Visible)
            Threading.Thread.Sleep(2000)
            Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No)
            Ui.Run(Sub() b.rnx_hdr_projected.Checked = True)
            ClickLater(b.Ok_btn)
            WaitFor(Function() Not b.Visible)
            Ui.Run(Sub() f.ProcessButton.PerformClick())
            Ui.Run(Sub() Log($"rows={f.DataGridView1.Rows.Count} shown={String.Join("|", Ui.Shown)}"))
            Ui.Reset()
            AnswerFile(Path.Combine(fl.Folder, "100_0001"))
            ClickLater(f.OpenImageFolderButton)
            WaitFor(Function()
                        g = My.MyProject.Forms.geotg_form
                        Return g.Visible
                    End Function, 120)
            Threading.Thread.Sleep(3000)
            Ui.Run(Sub()
                       Log($"shown={String.Join("|", Ui.Shown)} lbl={g.geotag_label.Text} / {g.geotag_lbl2.Text}")
                       For Each r As DataGridViewRow In g.DataGridView2.Rows
                           Log(String.Join(" ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.FormattedValue))))
                       Next
                   End Sub)
            Ui.Reset()
            For Each pb In {g.imu_info, g.reproj_info, g.csv_info, g.chkpoints_info, g.geotag_info, g.mapper_info}
                Click(pb)
            Next
            Click(g.geotag_lbl2)
            Log("info: " & String.Join(" | ", Ui.Shown))
            Ui.Reset()
            Dim outp = Path.Combine(fl.Folder, "out")
            Directory.CreateDirectory(outp)
            Ui.Answer("separtor_form", Sub(d) d.DialogResult = DialogResult.OK)
            AnswerFile(Path.Combine(outp, "cams.csv"))
            Click(g.export)
            Log("export: " & String.Join(" | ", Ui.Shown))
            For Each fn In Directory.GetFiles(outp)
                Log("== " & fn) : Log(File.ReadAllText(fn))
            Next
            Ui.Reset()
            Ui.Run(Sub() g.DataGridView2(7, 1).Value = True)
            Ui.Answer("separtor_form", Sub(d) d.DialogResult = DialogResult.OK)
            Ui.Answer("CameraGroundHeight", Sub(d)
                                                CType(d, CameraGroundHeight).CameraToGroundHeightTextBox.Text = "1.5"
                                                d.DialogResult = DialogResult.OK
                                            End Sub)
            AnswerFile(Path.Combine(outp, "gcp.txt"))
            Click(g.exportgroundphotos)
            Log("ground: " & String.Join(" | ", Ui.Shown))
            Log(File.ReadAllText(Path.Combine(outp, "gcp.txt")))
            Ui.Reset()
            AnswerFile(Path.Combine(outp, "cams.kml"))
            Click(g.export_to_kml_btn)
            Log("kml: " & String.Join(" | ", Ui.Shown))
            Log(File.ReadAllText(Path.Combine(outp, "cams.kml")))
            Ui.Reset()
            Click(g.geotag)
            Log("geotag: " & String.Join(" | ", Ui.Shown))
            Dim et = Process.Start(New ProcessStartInfo("exiftool", $"-n -csv -GPSLatitude -GPSLongitude -GPSAltitude -XMP:all ""{Path.Combine(fl.Folder, "100_0001")}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Log(et.StandardOutput.ReadToEnd())
            Ui.Reset()
            Ui.Answer("CS_form", Sub(d)
                                     Dim c = CType(d, CS_form)
                                     c.epsg_radio.Checked = True
                                     c.epsg_text.Text = "32756"
                                     c.Button7.PerformClick()
                                 End Sub)
            Click(g.reproject_btn)
            Threading.Thread.Sleep(3000)
            Ui.Run(Sub()
                       Log($"reproj shown={String.Join("|", Ui.Shown)} lbl={g.geotag_label.Text} / {g.geotag_lbl2.Text} proj={Form1.Projection} custom={Form1.Custom_CS}")
                       For Each r As DataGridViewRow In g.DataGridView2.Rows
                           Log(String.Join(" ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.FormattedValue))))
                       Next
                   End Sub)
            Ui.Reset()
            Click(g.geotag)
            Log("geotag2: " & String.Join(" | ", Ui.Shown))
            Click(g.Button1)
            WaitFor(Function() Not g.Visible)
            Log("back ok")
        End Using
    End Sub
End Class
