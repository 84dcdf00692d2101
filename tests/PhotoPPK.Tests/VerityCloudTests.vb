Imports System.IO
Imports System.Reflection

' VerityCloud: photogrammetry upload, GCP marking and results, opened from the main window as a user does.
Public Class VerityCloudTests
    Implements IClassFixture(Of StandInService), IDisposable
    Private ReadOnly standIn As StandInService
    Private ReadOnly fl As New TestFlight("--seconds 180 --photos 20")
    Private v As VerityCloud

    Public Sub New(fixture As StandInService)
        standIn = fixture
        Ui.Reset()
        File.Delete("pq.txt")
        Seed("autodesk/clients.txt", "YOUR_CLIENT_ID,YOUR_CLIENT_SECRET")
        Ui.Run(Sub()
                   My.MyProject.Forms.Form1 = Nothing : My.MyProject.Forms.VerityCloud = Nothing
                   My.MyProject.Forms.Form1.Show()
                   Click(My.MyProject.Forms.Form1.photogrammetry_btn)
                   v = My.MyProject.Forms.VerityCloud
               End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Run(Sub() v.Close())
        File.Delete("pq.txt") : File.Delete("tmp.txt")
        fl.Dispose()
    End Sub

    Private ReadOnly Property Photos As String
        Get
            Return Path.Combine(fl.Folder, "100_0001")
        End Get
    End Property

    ' Runs a protected On<Event> of a control, as the user's click on it would.
    Shared Sub Raise(c As Control, name As String, e As EventArgs)
        Clickable(c)
        c.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {e})
    End Sub

    ' Answers the next Mono file dialog (CommonDialog's DialogForm) with this path.
    Shared Sub AnswerFile(p As String)
        Ui.Answer("DialogForm", Sub(f)
                                    Dim d = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                                    If TypeOf d Is FolderBrowserDialog Then
                                        CType(d, FolderBrowserDialog).SelectedPath = p
                                        f.DialogResult = DialogResult.OK
                                        Return
                                    End If
                                    CType(d, FileDialog).CheckPathExists = False ' Mono's dialog opens on ~/Desktop, missing here
                                    CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(d), ComboBox).Text = p
                                    Click(CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(d), Button))
                                End Sub)
    End Sub

    ' A file of the stand-in's data folder; every test has the Autodesk client the program signs in with.
    Private Sub Seed(rel As String, ParamArray lines As String())
        Dim f = Path.Combine(standIn.Data, rel)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllLines(f, lines)
    End Sub

    Shared Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 60) As Boolean
        Dim t = Date.Now.AddSeconds(seconds), ok = False
        Do
            Ui.Run(Sub() ok = cond())
            If ok OrElse Date.Now > t Then Return ok
            Threading.Thread.Sleep(200)
        Loop
    End Function

    Private Sub ImportPhotos()
        AnswerFile(Photos)
        Ui.Run(Sub()
                   Click(v.Import_Photos)
                   Click(v.import_folder)
               End Sub)
        Assert.True(WaitFor(Function() v.ListView1.Items.Count = 20), "thumbnails")
    End Sub

    ' A GCP file (ID, lat, long, elevation) with one point on the ground under DJI_0005 and one far away.
    Private Function ImportGcps() As String()
        Dim t = fl.Truth()(4), g = {"G1", t("cam_lat"), t("cam_lon"), (CDbl(t("cam_h")) - 80).ToString("0.000")}
        File.WriteAllLines(Path.Combine(fl.Folder, "gcps.csv"), {"ID,Lat,Long,Elevation", String.Join(",", g), "G2,-33.9,151.3,40.0"})
        AnswerFile(Path.Combine(fl.Folder, "gcps.csv"))
        Ui.Answer("image_coords_form", Sub(f) f.BeginInvoke(New MethodInvoker(Sub() Click(CType(f, image_coords_form).ok_button))))
        Ui.Run(Sub()
                   Click(v.Import_gcps)
                   Click(v.import_gcp_file)
               End Sub)
        Return g
    End Function

    <Fact>
    Public Sub PhotoFolderFillsImageGridAndThumbnails()
        ImportPhotos()
        Ui.Run(Sub()
                   Assert.Equal(20, v.ImageGridView.RowCount)
                   Dim row = v.ImageGridView.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).Value = "DJI_0005.JPG")
                   Dim t = fl.Truth()(4)
                   Assert.InRange(CDbl(row.Cells(2).Value) - CDbl(t("ant_lat")), -0.0001, 0.0001) ' the photo's onboard fix, ~1 m off
                   Assert.InRange(CDbl(row.Cells(3).Value) - CDbl(t("ant_lon")), -0.0001, 0.0001)
                   Assert.Equal(20, Directory.GetFiles(Path.Combine(Photos, "Thumbs"), "*.JPG").Length)
               End Sub)
    End Sub

    <Fact>
    Public Sub GcpAndImageCoordinateFilesFillTheGrids()
        ImportPhotos()
        Dim g = ImportGcps()
        File.WriteAllLines(Path.Combine(fl.Folder, "img.txt"), {"DJI_0005.JPG -33.5 151.5 99.5"})
        AnswerFile(Path.Combine(fl.Folder, "img.txt"))
        Ui.Run(Sub()
                   Click(v.Import_Photos)
                   Click(v.import_imgcoords)
               End Sub)
        Ui.Run(Sub()
                   Assert.Equal({g(0), g(1), g(2), g(3)}, Enumerable.Range(0, 4).Select(Function(i) CStr(v.GCP_GridView(i, 0).Value)))
                   Assert.Equal("G2", v.GCP_GridView(0, 1).Value)
                   Dim row = v.ImageGridView.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).Value = "DJI_0005.JPG")
                   Assert.Equal({"-33.5", "151.5", "99.5"}, {row.Cells(2).Value, row.Cells(3).Value, row.Cells(4).Value})
               End Sub)
    End Sub

    ' G2's only mark is cancelled, which leaves its block with no image; G1 is marked on DJI_0005.
    <Fact>
    Public Sub MarkedGcpAndPhotosUploadToAScene()
        Seed("4dmapper/users.txt", "pilot@example.com,secret,u42,100")
        ImportPhotos()
        ImportGcps()
        Ui.Run(Sub()
                   Dim ic = v.ImageControl2
                   Dim mark = Sub(gcp As Integer, photo As String)
                                  Raise(v.GCP_GridView, "OnCellClick", New DataGridViewCellEventArgs(0, gcp))
                                  Dim item = v.ListView1.Items.Cast(Of ListViewItem).First(Function(i) i.Text = photo)
                                  item.Focused = True : item.Selected = True
                                  Raise(ic, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, CInt(ic.ZoomFactor * 3), CInt(ic.ZoomFactor * 6), 0))
                              End Sub
                   mark(1, "DJI_0006.JPG")
                   Click(v.Cancel_mark)
                   mark(0, "DJI_0005.JPG")
                   Click(v.Upload)
                   v.username.Text = "pilot@example.com" : v.pass.Text = "secret" : v.prjname.Text = "Farm"
               End Sub)
        VerityCloud.geotagged = False
        Dim images = ""
        Ui.Answer("account_form_desktop", Sub(f)
                                              images = CType(f, account_form_desktop).imgs_no_label.Text
                                              f.DialogResult = DialogResult.OK
                                          End Sub)
        Ui.Answer("MessageBoxForm", Sub(f) f.DialogResult = DialogResult.OK)
        Ui.Run(Sub() Click(v.upload_button))
        Assert.True(WaitFor(Function() Ui.Shown.Any(Function(s) s.Contains("Results will be")), 120), String.Join("|", Ui.Shown))
        Assert.Equal("20", images)
        Dim marks = File.ReadAllText("marks.xml")
        Assert.Contains("<marker id=""0"" name=""G1"">", marks)
        Assert.Contains("<image name=""DJI_0005.JPG"" xpixel=""3"" ypixel=""6""/>", marks)
        Assert.Contains("checkpoint=""false""/>", marks) ' the clicked GCP is ticked as a control point
        Assert.DoesNotContain("G2", marks) ' a block left with no image is dropped
        Dim pq = File.ReadAllLines("pq.txt").Last().Split(","c)
        Assert.Equal({"Farm", "20"}, {pq(0), pq(2)})
        Dim scene = Path.Combine(standIn.Data, "autodesk", pq(1))
        Assert.Equal(20, Directory.GetFiles(Path.Combine(scene, "image")).Length)
        Assert.Equal(marks, File.ReadAllText(Path.Combine(scene, "survey", "marks.xml")))
        Assert.True(File.Exists(Path.Combine(standIn.Data, "4dmapper", "projects", "u42", "Farm", "Ortho_DSM", "Farm_" & pq(1) & ".json")))
    End Sub

    <Fact>
    Public Sub StatusRefreshReadsScenesBack()
        Seed("autodesk/done1/report.json", "{}")
        Seed("autodesk/wait1/scene.json", "{}")
        Seed("autodesk/bad1/error.txt", "{}")
        File.WriteAllLines("pq.txt", {"A,done1,20", "", "B,wait1,30", "C,bad1,5"})
        Ui.Run(Sub()
                   Click(v.Results)
                   Dim rows = v.status_gridview.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value))).ToArray()
                   Assert.Equal({$"A|Processing : 100%|20|{standIn.Url}/autodesk/done1/report.json|{standIn.Url}", "B|Processing : 0%|30|NA|NA", "C|Processing : 0%|5|ERROR|NA"}, rows)
               End Sub)
    End Sub
End Class
