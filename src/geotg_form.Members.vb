Imports System.IO
Imports System.Text.RegularExpressions
Imports <xmlns="http://www.opengis.net/kml/2.2">

Partial Public Class geotg_form
    ''' <summary>GPS seconds of week of each photo row, ascending.</summary>
    Public Shared tsg As ArrayList
    ''' <summary>geo_coords before an IMU correction, restored when it fails.</summary>
    Public Shared geo_coords0 As ArrayList

    'exiftool prints XMP rationals as "a/b": returns the value as text, anything else unchanged
    Public Shared Function EvalRational(s As String) As String
        Dim p = s.Split("/"c)
        Return If(p.Length = 2, (Val(p(0)) / Val(p(1))).ToString(Globalization.CultureInfo.InvariantCulture), s)
    End Function

    'runs bin\exiftool.exe, moves ProgressBar1 from progressStart by progressWeight*100 over imgno files
    Private Sub RunExifTool(args As String, imgno As Integer, progressStart As Integer, progressWeight As Double)
        Dim psi As New ProcessStartInfo(Path.Combine(Application.StartupPath, "bin", "exiftool.exe"), args & " -progress") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
        Dim out As New Text.StringBuilder, err As New Text.StringBuilder, done = 0
        Using p = Process.Start(psi)
            AddHandler p.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then err.AppendLine(e.Data)
            p.BeginErrorReadLine()
            Dim line = p.StandardOutput.ReadLine()
            While line IsNot Nothing
                If line.StartsWith("========") Then
                    done += 1
                    ProgressBar1.Value = Math.Min(100, progressStart + CInt(progressWeight * 100 * Math.Min(done, imgno) / Math.Max(imgno, 1)))
                    Application.DoEvents()
                Else
                    out.AppendLine(line)
                End If
                line = p.StandardOutput.ReadLine()
            End While
            p.WaitForExit()
            'with -csv= exiftool prints its "N image files updated" summary on stderr
            Dim m = Regex.Match(out.ToString() & err.ToString(), "(\d+) image files updated")
            lastExifToolUpdatedCount = If(m.Success, CInt(m.Groups(1).Value), 0)
            Logging.Logger.Info("exiftool " & args & ": " & out.ToString() & err.ToString())
            If p.ExitCode <> 0 Then Throw New Exception($"exiftool exited with code {p.ExitCode}: {err}")
        End Using
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Close()
    End Sub

    'one Placemark per photo row in WGS84; a custom CS grid holds projected values, so geo_coords (lon, lat, h) is used
    Private Sub export_to_kml_btn_Click(sender As Object, e As EventArgs) Handles export_to_kml_btn.Click
        SaveFileDialog1.Filter = "KML File|*.kml"
        SaveFileDialog1.Title = "Save KML File"
        SaveFileDialog1.FileName = ""
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim pt = Function(i As Integer) If(Form1.Custom_CS, {geo_coords(3 * i), geo_coords(3 * i + 1), geo_coords(3 * i + 2)},
                                                           {DataGridView2(4, i).Value, DataGridView2(3, i).Value, DataGridView2(5, i).Value})
        Dim kml = <?xml version="1.0" encoding="UTF-8"?>
                  <kml><Document><name><%= Path.GetFileNameWithoutExtension(SaveFileDialog1.FileName) %></name>
                          <%= From i In Enumerable.Range(0, DataGridView2.RowCount)
                              Select <Placemark><name><%= DataGridView2(0, i).Value %></name>
                                         <Point><coordinates><%= String.Join(",", pt(i).Select(Function(v) Convert.ToDouble(v).ToString("R", Globalization.CultureInfo.InvariantCulture))) %></coordinates></Point>
                                     </Placemark> %>
                      </Document></kml>
        kml.Save(SaveFileDialog1.FileName)
        MessageBox.Show($"KML file saved to:{Environment.NewLine}{SaveFileDialog1.FileName}", "Export Complete")
    End Sub
End Class
