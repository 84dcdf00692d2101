' Runs a WinForms window where four tab buttons switch between overlapping docked panels for
' photos, GCPs, upload and results. Importing a folder first checks the JPG count. It then reads
' per-photo EXIF fields through ExifToolIO into ImageGridView and adds up the image sizes. After
' that it starts BackgroundWorker1, whose progress event builds or reloads a Thumbs cache shown in
' ListView1. Clicking a GCP row can narrow ListView1 to the photos that filter_photos returns,
' reusing those cached thumbnails, so the import must run first. Double-clicking ImageControl2
' stores a point in p, which the overlay paint handler draws scaled by zoom and origin.
Imports System.IO
Imports System.Drawing.Drawing2D
Partial Public Class VerityCloud
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Controls and grid columns used by the handlers below; layout and wiring are set where the
    ''' form is built, and WithEvents is what lets the Handles clauses attach to them.
    ''' </summary>
    Friend WithEvents Import_gcps As Button
    Friend WithEvents Import_Photos As Button
    Friend WithEvents photo_grid_panel As Panel
    Friend WithEvents button_group As Panel
    Friend WithEvents GCP_Panel As Panel
    Friend WithEvents Cancel_mark As Button
    Friend WithEvents GCP_GridView As DataGridView
    Friend WithEvents ListView1 As ListView
    Friend WithEvents button_group2 As Panel
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents loading_label As Label
    Friend WithEvents Filter_by_gcp As CheckBox
    Friend WithEvents gcp_label As Label
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Upload As Button
    Friend WithEvents Upload_Panel As Panel
    Friend WithEvents status_gridview As DataGridView
    Friend WithEvents upload_group As Panel
    Friend WithEvents img_count As DataGridViewTextBoxColumn
    Friend WithEvents Column11 As DataGridViewLinkColumn
    Friend WithEvents Column12 As DataGridViewLinkColumn
    Friend WithEvents Label10 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents Column6 As DataGridViewTextBoxColumn
    Friend WithEvents Column7 As DataGridViewTextBoxColumn
    Friend WithEvents Column8 As DataGridViewTextBoxColumn
    Friend WithEvents Column9 As DataGridViewTextBoxColumn
    Friend WithEvents Column10 As DataGridViewCheckBoxColumn
    Friend WithEvents LinkLabel2 As LinkLabel
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents Results_Panel As Panel
    Friend WithEvents results_group As Panel
    Friend WithEvents Label11 As Label
    Public WithEvents Results As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents ImageControl2 As ImageControl
    Friend WithEvents Button2 As Button
    Public WithEvents ImageGridView As DataGridView
    Friend WithEvents Button6 As Button
    Friend WithEvents Button7 As Button
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents CheckBox5 As CheckBox
    Friend WithEvents CheckBox6 As CheckBox
    Friend WithEvents CheckBox7 As CheckBox
    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Column5 As DataGridViewTextBoxColumn
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents LogoPanel As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents import_folder As Button
    Friend WithEvents import_gcp_file As Button
    Friend WithEvents import_imgcoords As Button
    Friend WithEvents pname As DataGridViewTextBoxColumn
    Friend WithEvents stat As DataGridViewTextBoxColumn
    Friend WithEvents workflow_label As Label

    ''' <summary>
    ''' Declared without a type, so it is an Object; Load stores only the minute of the hour in it
    ''' (0 to 59), not a full time.
    ''' </summary>
    Public start_time
    Public img_path As String
    ''' <summary>
    ''' Shared fields hold one value across all instances of the form; import_from_computer resets
    ''' total_size to 0 and sets image_count only after EXIF parsing succeeds.
    ''' </summary>
    Public Shared image_count As Integer
    Public Shared total_size As Double
    ''' <summary>
    ''' Set to True and False in import_gcp_file_Click just before image_coords_form is shown.
    ''' </summary>
    Public gcp_coords As Boolean
    Public img_coords As Boolean

    ''' <summary>
    ''' p is the marker position in image coordinates, and (0,0) means no marker; p0 keeps the last
    ''' point the paint handler drew.
    ''' </summary>
    Dim p As Point, p0 As Point
    Dim undo As Boolean
    ''' <summary>
    ''' Index of the GCP row chosen in GCP_GridView_CellContentClick, used to read that row's values
    ''' for filtering.
    ''' </summary>
    Dim selected_raw As Integer
    ''' <summary>
    ''' Last clicked GCP row; it starts at 0, so a first click on row 0 counts as the same row and
    ''' does not reset p.
    ''' </summary>
    Dim nPrevLineIndex As Integer
    Public marke_inx_changed As Boolean
    Dim mark_accepted As Boolean
    Dim marked As Boolean

    ''' <summary>
    ''' Image file names returned by filter_photos for the selected GCP; each name is also the file
    ''' name of its cached thumbnail.
    ''' </summary>
    Dim photolist As New ArrayList


    ''' <summary>
    ''' The tab handlers follow one pattern: show their own panel and button group, hide the rest,
    ''' paint their button orange (255,125,0) and the others ControlDarkDark.
    ''' </summary>
    Public Sub Import_Photos_Click(sender As Object, e As EventArgs) Handles Import_Photos.Click
        button_group.Visible = True
        results_group.Visible = False
        Import_Photos.FlatStyle = FlatStyle.Flat
        Import_gcps.FlatStyle = FlatStyle.Flat
        Results.FlatStyle = FlatStyle.Flat
        Upload.FlatStyle = FlatStyle.Flat

        photo_grid_panel.Visible = True
        ' All the main panels are docked Fill on top of each other, so z-order and Visible decide
        ' which one shows.
        GCP_Panel.SendToBack()
        button_group2.Visible = False
        Upload_Panel.Visible = False
        upload_group.Visible = False

        Import_Photos.BackColor = Color.FromArgb(255, 125, 0)
        Import_gcps.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Results.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Upload.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Results_Panel.Visible = False


    End Sub

    Private Sub Import_gcps_Click(sender As Object, e As EventArgs) Handles Import_gcps.Click
        GCP_Panel.BringToFront()
        results_group.Visible = False
        button_group.Visible = False
        button_group2.Visible = True
        Import_Photos.FlatStyle = FlatStyle.Flat
        Import_gcps.FlatStyle = FlatStyle.Flat
        Results.FlatStyle = FlatStyle.Flat
        Upload.FlatStyle = FlatStyle.Flat


        Import_Photos.BackColor = Color.Transparent
        Results.BackColor = Color.Transparent
        Upload.BackColor = Color.Transparent

        Import_gcps.BackColor = Color.FromArgb(255, 125, 0)
        Import_Photos.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Results.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Upload.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        photo_grid_panel.Visible = False
        upload_group.Visible = False
        Upload_Panel.Visible = False
        Results_Panel.Visible = False

    End Sub

    Public Sub Upload_Click(sender As Object, e As EventArgs) Handles Upload.Click
        results_group.Visible = False
        Upload.BackColor = Color.FromArgb(255, 125, 0)
        Import_Photos.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Import_gcps.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Results.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        button_group.Visible = False

        Import_Photos.FlatStyle = FlatStyle.Flat
        Import_gcps.FlatStyle = FlatStyle.Flat
        Results.FlatStyle = FlatStyle.Flat
        Upload.FlatStyle = FlatStyle.Flat

        photo_grid_panel.Visible = False
        GCP_Panel.SendToBack()
        button_group2.Visible = False
        Upload_Panel.Visible = True
        upload_group.Visible = True
        Results_Panel.Visible = False

    End Sub

    ''' <summary>
    ''' Busy-waits while still pumping messages: seconds*100+1 iterations of 10 ms each, so wait(2)
    ''' runs 201 iterations, about 2.01 s.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For i As Integer = 0 To seconds * 100
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Shows the results panel, then lets pending paint messages run before refreshing the results
    ''' through update_button_Click.
    ''' </summary>
    Public Sub Results_Click(sender As Object, e As EventArgs) Handles Results.Click
        '*************************
        'Show results
        '*************************
        Results.BackColor = Color.FromArgb(255, 125, 0)
        results_group.Visible = True
        Import_gcps.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Import_Photos.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Upload.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        button_group.Visible = False

        Import_Photos.FlatStyle = FlatStyle.Flat
        Import_gcps.FlatStyle = FlatStyle.Flat
        Upload.FlatStyle = FlatStyle.Flat
        Results.FlatStyle = FlatStyle.Popup
        photo_grid_panel.Visible = False
        GCP_Panel.SendToBack()
        button_group2.Visible = False
        Upload_Panel.Visible = False
        upload_group.Visible = False
        Results_Panel.Visible = True

        ' With 0 seconds the loop runs once (about 10 ms), long enough for DoEvents to process the
        ' visibility changes above.
        wait(0)
        update_button_Click(Nothing, Nothing)


    End Sub

    Private Sub VerityMapper_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Only the Minute part is kept; a form loaded at 14:37 stores 37.
        start_time = Date.Now().Minute

        ' Relative path, so marks.xml is resolved against the current working directory and any
        ' earlier copy is removed on each start.
        If My.Computer.FileSystem.FileExists("marks.xml") Then
            Kill("marks.xml")
        End If

        photo_grid_panel.Dock = DockStyle.Fill
        photo_grid_panel.BringToFront()
        Upload_Panel.Dock = DockStyle.Fill
        Upload_Panel.BringToFront()
        GCP_Panel.Dock = DockStyle.Fill
        Results_Panel.Dock = DockStyle.Fill

        If BackgroundWorker1.CancellationPending Then BackgroundWorker1.CancelAsync()


        ' EnableHeadersVisualStyles must be False for the custom header BackColor to show; the
        ' same header style is applied to all three grids.
        ImageGridView.EnableHeadersVisualStyles = False
        ImageGridView.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(241, 224, 196)
        ImageGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        GCP_GridView.EnableHeadersVisualStyles = False
        GCP_GridView.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(241, 224, 196)
        GCP_GridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        GCP_GridView.ColumnHeadersHeight = 35
        ImageGridView.ColumnHeadersHeight = 35
        status_gridview.EnableHeadersVisualStyles = False
        status_gridview.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(241, 224, 196)
        status_gridview.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        status_gridview.ColumnHeadersHeight = 35
        If Me.BackgroundWorker1.CancellationPending Then BackgroundWorker1.CancelAsync()
        ' Starts a first thumbnail pass at load time; import_from_computer starts the worker again
        ' after each import.
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub import_folder_Click(sender As Object, e As EventArgs) Handles import_folder.Click
        import_from_computer()
    End Sub

    ''' <summary>
    ''' Validates the chosen folder, parses one EXIF line per photo into ImageGridView, then starts
    ''' the thumbnail worker.
    ''' </summary>
    Sub import_from_computer()
        ExifToolIO.Initialize()

        Dim folderpath As String
        Dim exif_data As String
        Dim image_count_ As Integer = 0
        total_size = 0
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The grid is cleared before the count checks, so a rejected folder leaves it empty.
            ImageGridView.Rows.Clear()
            folderpath = FolderBrowserDialog1.SelectedPath
            img_path = folderpath
            Application.DoEvents()
            Me.Update()

            Dim di As New IO.DirectoryInfo(folderpath)
            ' The filter is case-insensitive on the extension, so .jpg and .JPG both count; other
            ' image types are ignored.
            Dim aryFi As IO.FileInfo() = di.GetFiles().Where(Function(x) x.Extension.ToLower() = ".jpg").ToArray()

            ' Accepted counts are 20 to 1000 inclusive; for example, 15 photos stop at the second
            ' check with a warning.
            If aryFi.Count() = 0 Then
                MessageBox.Show("No JPG photos found in : " + folderpath + "  please try again.")
                loading_label.Visible = False
                Exit Sub

            End If

            If aryFi.Count() < 20 Then
                MessageBox.Show("At least 20 images is required.", "Warning!")
                Exit Sub
            End If

            If aryFi.Count() > 1000 Then
                MessageBox.Show("Maximum number of photos per each upload is 1000 !", "Warning!")
                Exit Sub
            End If


            Try
                loading_label.Visible = True


                ' The exiftool arguments ask for tab-separated output (-T), with one value per
                ' requested tag in order: file name, width, height, original date/time, numeric
                ' GPS latitude, longitude and altitude, and the three flight angles. The -c format
                ' prints coordinates with a sign and 10 decimals.
                ExifToolIO.Cmd("-c %+.10f -s -s -s -filename -ImageWidth -ImageHeight -ExifIFD:DateTimeOriginal -GPSlatitude# -GPSLongitude# -GPSaltitude# -xmp:FlightRollDegree -xmp:FlightPitchDegree -xmp:FlightYawDegree -T ", True)
                ' Runs the prepared command over the whole folder and returns all output as one
                ' string; the 5000 is handed to ExifToolIO as is.
                exif_data = ExifToolIO.Execute(folderpath, 5000)

                Using reader As New StringReader(exif_data)
                    While reader.Peek <> -1

                        Dim line As String = reader.ReadLine()
                        ' Tabs become spaces so a single split on spaces separates the fields; the
                        ' space inside the date/time value then splits it into words(3) and
                        ' words(4).
                        While InStr(line, vbTab)
                            line = Replace(line, vbTab, " ", 1, , CompareMethod.Binary)
                        End While
                        Dim words() As String = line.Split(New Char() {" "c})

                        ' Only lines whose first token contains ".jpg" or ".JPG" become rows; all
                        ' other output lines are skipped.
                        If words(0).Contains(".jpg") Or words(0).Contains(".JPG") Then

                            ' The row holds the file name, the date and time joined with no
                            ' separator, then latitude, longitude and altitude.
                            ImageGridView.Rows.Add({words(0), words(3) + words(4), words(5), words(6), words(7)})
                            image_count_ = image_count_ + 1
                            ' Int16 conversion throws above 32767; any exception in this block
                            ' goes to the Catch, which hides the label and shows the message.
                            Dim photo_height As Integer = Convert.ToInt16(words(1))
                            Dim photo_width As Integer = Convert.ToInt16(words(2))
                            ' Adds pixels in billions per photo: a 4000 by 3000 image adds
                            ' 12,000,000 / 1e9 = 0.012.
                            total_size += (photo_height * photo_width) / 1000000000.0

                        End If
                    End While
                End Using
                loading_label.Visible = False
                ' image_count is updated only here, so a failed parse keeps the count from the
                ' previous import.
                image_count = image_count_
                ExifToolIO.Close(True)
            Catch
                loading_label.Visible = False
                MessageBox.Show("Unable to read exif data, please import image coordinate files before uploading.")
            End Try

            If Me.BackgroundWorker1.CancellationPending Then BackgroundWorker1.CancelAsync()
            Me.BackgroundWorker1.WorkerSupportsCancellation = True
            Me.BackgroundWorker1.WorkerReportsProgress = True
            Me.BackgroundWorker1.RunWorkerAsync()

        End If

    End Sub

    ''' <summary>
    ''' Does no real work itself: it reports progress once so that the thumbnail code runs in
    ''' ProgressChanged, which is raised on the UI thread where the controls can be used.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        BackgroundWorker1.ReportProgress(1, "")

        If BackgroundWorker1.CancellationPending Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Fills ListView1 from a Thumbs folder inside img_path. It regenerates every thumbnail when
    ''' the cache is empty or its file count differs from ImageGridView.RowCount; otherwise it loads
    ''' the existing files.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Dim jpg_thumbs As String = img_path + "/Thumbs"

        Try

            ListView1.Items.Clear()
            Dim imgList As New ImageList()
            imgList.ImageSize = New Size(100, 80)
            ListView1.LargeImageList = imgList
            Dim img_count As Integer = 0
            Dim item As New ListViewItem()


            If System.IO.Directory.Exists(jpg_thumbs) = False Then
                System.IO.Directory.CreateDirectory(jpg_thumbs)
            End If

            ' Example: 50 grid rows and 48 cached files cause a full regeneration, which
            ' overwrites the existing thumbnails with the same names.
            If System.IO.Directory.GetFiles(jpg_thumbs).Count() = 0 Or Not System.IO.Directory.GetFiles(jpg_thumbs).Count() = ImageGridView.RowCount Then
                ListView1.LargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
                For i = 0 To ImageGridView.RowCount - 1
                    ' Skips rows whose file-name cell is empty.
                    If ImageGridView(0, i).Value <> Nothing Then

                        Dim tmp_img As System.Drawing.Image
                        Dim thumb As System.Drawing.Image

                        tmp_img = System.Drawing.Image.FromFile(img_path + "/" + ImageGridView(0, i).Value)
                        ' Each thumbnail is a fixed 100 by 80 size, matching the ImageList size,
                        ' whatever the aspect ratio of the source.
                        thumb = tmp_img.GetThumbnailImage(100, 80, Nothing, Nothing)

                        thumb.Save(jpg_thumbs + "/" + ImageGridView(0, i).Value, System.Drawing.Imaging.ImageFormat.Jpeg)
                        ' A clone goes into the ImageList because the thumbnail and source image
                        ' are disposed at the end of each pass.
                        imgList.Images.Add(thumb.Clone())
                        ' Item image index img_count counts only rows actually added, so it stays
                        ' aligned with the ImageList even when blank rows are skipped.
                        ListView1.Items.Add(ImageGridView(0, i).Value, img_count)
                        ListView1.Refresh()
                        ' DoEvents lets the list repaint as each thumbnail is added, because this
                        ' loop runs on the UI thread.
                        System.Windows.Forms.Application.DoEvents()
                        img_count = img_count + 1

                        thumb.Dispose()
                        tmp_img.Dispose()

                    End If
                Next


            Else

                ListView1.Items.Clear()
                imgList.Images.Clear()
                imgList.ImageSize = New Size(100, 80)
                ListView1.LargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit

                Dim di_ As New IO.DirectoryInfo(jpg_thumbs)
                ' In this branch items are listed in directory order from the cache, not in grid
                ' row order.
                Dim aryFi_ As IO.FileInfo() = di_.GetFiles().Where(Function(x) x.Extension.ToLower() = ".jpg").ToArray()
                Dim fi_ As IO.FileInfo

                Dim i As Integer = 0

                For Each fi_ In aryFi_
                    Dim tmp_image As Image
                    tmp_image = Drawing.Image.FromFile(jpg_thumbs + "/" + fi_.ToString())
                    imgList.Images.Add(tmp_image)
                    ListView1.Items.Add(fi_.ToString, i)
                    System.Windows.Forms.Application.DoEvents()
                    tmp_image.Dispose()
                    i = i + 1
                Next fi_

            End If

        Catch
        End Try

        ' Requests cancellation after the single pass; DoWork has already returned by then.
        Me.BackgroundWorker1.CancelAsync()

    End Sub

    Private Sub import_gcp_file_Click(sender As Object, e As EventArgs) Handles import_gcp_file.Click
        gcp_coords = True
        img_coords = False
        ' Opens the coordinates dialog modally after setting the flags above.
        image_coords_form.ShowDialog()

    End Sub
    ''' <summary>
    ''' Selects the clicked GCP row and marks its column 4 True. When the row differs from the
    ''' previous one it resets the marker point. With the filter box checked, it rebuilds ListView1
    ''' from the cached thumbnails of the photos filter_photos returns for the row's columns 1 to 3.
    ''' </summary>
    Private Sub GCP_GridView_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        Try
            get_selected_gcp()
            Dim grid As DataGridView = sender
            Dim tmp_imgList As New ImageList()
            GCP_GridView.ClearSelection()

            mark_accepted = False
            marked = False

            ' Taken from e.RowIndex; a header click gives -1 and throws here, which the empty
            ' Catch absorbs.
            Dim crow = GCP_GridView.Rows(e.RowIndex).Index
            GCP_GridView.Rows(crow).Selected = True
            selected_raw = crow
            GCP_GridView.Item(4, crow).Value = True

            gcp_label.Text = "Selected GCP ID: " + GCP_GridView.Item(0, crow).Value.ToString()

            ' Changing rows clears p to (0,0), which makes the paint handler skip the marker until
            ' a new double-click.
            If nPrevLineIndex <> crow Then
                nPrevLineIndex = crow
                marke_inx_changed = True
                p.X = 0
                p.Y = 0
            Else
                marke_inx_changed = False
            End If
            If Filter_by_gcp.Checked = True Then
                photolist.Clear()
                tmp_imgList.Images.Clear()
                photolist.Clear()
                ' ListView.Clear also removes columns and items, unlike Items.Clear.
                ListView1.Clear()
                photolist = filter_photos(GCP_GridView.Item(1, selected_raw).Value, GCP_GridView.Item(2, selected_raw).Value, GCP_GridView.Item(3, selected_raw).Value) 'filter to a list of image names which contains the gcp

                If photolist.Count <> 0 Then

                    ListView1.LargeImageList = tmp_imgList
                    tmp_imgList.ImageSize = New Size(100, 80)
                    ListView1.LargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit

                    Dim img_count As Integer = 0
                    Dim tmp_image As System.Drawing.Image
                    Dim item As New ListViewItem()

                    For Each img_item In photolist
                        ' Reads from the Thumbs cache, so the thumbnail pass must already have
                        ' written a file with this name.
                        tmp_image = System.Drawing.Image.FromFile(img_path + "/Thumbs/" + img_item)

                        ' A clone is kept because the loaded image is disposed right after, which
                        ' also frees the file.
                        tmp_imgList.Images.Add(tmp_image.Clone())
                        ListView1.Items.Add(img_item, img_count)
                        System.Windows.Forms.Application.DoEvents()

                        img_count = img_count + 1
                        tmp_image.Dispose()
                    Next
                Else
                    ListView1.Items.Clear()
                    ' With no matching photos the viewer image is cleared as well as the list.
                    ImageControl2.Image = Nothing

                End If
            End If
            ListView1.Refresh()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Draws the accepted-mark icon over the viewer after perform_paint. The point p is in image
    ''' coordinates and is converted to control space by subtracting Origin and scaling by
    ''' ZoomFactor.
    ''' </summary>
    Private Sub imagecontrol2_Paint(sender As Object) Handles ImageControl2.PaintOverlay, ImageControl2.PaintOverlay
        perform_paint()

        ' A new Bitmap is created from the resource on every paint.
        Dim icon As New Bitmap(My.Resources.done)

        Dim sender_img As System.Drawing.Graphics = sender
        Dim marker As System.Drawing.Point
        Dim zoom As Double = ImageControl2.ZoomFactor

        ' Both coordinates must be non-zero, so a point on either image axis is treated as no
        ' marker.
        If p.X <> 0 And p.Y <> 0 Then

            p0.X = p.X
            p0.Y = p.Y
            ' Example: p=(600,400), Origin=(500,300), zoom 2 gives marker (200,200); the 50 by 50
            ' icon then covers 175 to 225 on each axis, centered on the point.
            marker.X = (p.X - ImageControl2.Origin.X) * zoom
            marker.Y = (p.Y - ImageControl2.Origin.Y) * zoom
            ' While undo is set the marker is not drawn and marked is cleared, though p and p0 are
            ' kept.
            If undo = True Then
                marked = False
                GoTo line2
            End If

            sender_img.DrawImage(icon,
                                 New Rectangle(marker.X - 25, marker.Y - 25, 50, 50),
                                 0, 0, 50, 50, GraphicsUnit.Pixel)
            marked = True

line2:
        End If
    End Sub

    ''' <summary>
    ''' Stores the double-clicked point as the new marker, clears undo and any earlier acceptance,
    ''' enables Cancel_mark, then runs apply_marker.
    ''' </summary>
    Private Sub imagecontrol2_DoubleClick(ByVal e As System.Drawing.Point) Handles ImageControl2.Mouse_Double_Click
        p.X = e.X
        p.Y = e.Y
        marked = True
        Cancel_mark.Enabled = True
        mark_accepted = False
        undo = False

        apply_marker()

        ' Refresh repaints the control so the marker is drawn at the new p.
        ImageControl2.Refresh()

    End Sub


End Class
