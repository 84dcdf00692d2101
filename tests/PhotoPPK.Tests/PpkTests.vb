Imports System.IO
Imports System.Reflection

Public Class PpkTests
    Implements IClassFixture(Of StandInService)

    Shared Sub Log(s As String)
        File.AppendAllText("/tmp/ppk2x/log.txt", s & vbLf)
    End Sub

    ' Answers the next Mono file dialog (CommonDialog's DialogForm) with these paths.
    Shared Sub AnswerFile(ParamArray paths As String())
        Ui.Answer("DialogForm", Sub(f)
                                    Dim fd = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                                    Dim box = CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fd), ComboBox)
                                    box.Text = If(paths.Length = 1, paths(0), String.Join(" ", paths.Select(Function(p) """" & p & """")))
                                    CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fd), Button).PerformClick()
                                End Sub)
    End Sub

    ' Clicks later on the UI thread, so a dialog the click opens stays open while the test goes on.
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
        Throw New TimeoutException()
    End Sub

    <Fact>
    Public Sub Explore()
        Using fl As New TestFlight()
            Dim f As Form1 = Nothing, b As Base_station_frm = Nothing
            Ui.Run(Sub()
                       f = My.MyProject.Forms.Form1
                       f.Show()
                       b = My.MyProject.Forms.Base_station_frm
                   End Sub)
            AnswerFile(fl.RoverObs)
            Ui.Run(Sub() f.ImportLogButton.PerformClick())
            Ui.Run(Sub() Log($"log={f.AircraftLog.Text} t={f.t_start:o}..{f.t_end:o} int={f.obsInterval} ev={f.eventEpochs.Count} lbl={f.events_label.Text} base={f.ImportBaseButton.Enabled} shown={String.Join("|", Ui.Shown)}"))
            ClickLater(f.ImportBaseButton)
            WaitFor(Function() b.Visible)
            Ui.Run(Sub() b.rinex_radio.Checked = True)
            AnswerFile(fl.BaseObs)
            ClickLater(b.OpenBase)
            WaitFor(Function() b.BaseLog.Text <> "" AndAlso Not b.PictureBox1.Visible)
            Threading.Thread.Sleep(2000)
            Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No)
            Ui.Run(Sub() b.rnx_hdr_projected.Checked = True)
            Ui.Run(Sub() Log($"base={f.base_rinex} nav={String.Join(",", If(f.rinexNavFiles, {}))} N={b.N_cs.Text} E={b.E_cs.Text} H={b.H_cs.Text} bh={b.BaseHeight.Text} dist={f.BaselineDistanceDescriptionLabel.Text} btime={f.base_time_labl.Text} shown={String.Join("|", Ui.Shown)}"))
            ClickLater(b.Ok_btn)
            WaitFor(Function() Not b.Visible)
            Ui.Run(Sub() Log($"process={f.ProcessButton.Enabled}"))
            Ui.Run(Sub() f.ProcessButton.PerformClick())
            Ui.Run(Sub() Log($"rows={f.DataGridView1.Rows.Count} shown={String.Join("|", Ui.Shown)}"))
            Ui.Run(Sub()
                       For Each r As DataGridViewRow In f.DataGridView1.Rows
                           Log(String.Join(" ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.FormattedValue))))
                       Next
                   End Sub)
            For Each t In fl.Truth()
                Log(String.Join(" ", t.Select(Function(kv) kv.Key & "=" & kv.Value)))
            Next
        End Using
    End Sub
End Class
