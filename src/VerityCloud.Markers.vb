' Lets a user mark ground control points on photos and then start an upload. Marks are kept in
' mark_list as lines of XML-like text, one line per element. Each GCP gets a block keyed by its
' GCP_GridView row index: a marker header, an images line, one image line per photo with its pixel
' position, and closing images and marker lines. Selecting a photo commits any pending mark, then
' check_status reads that photo's saved position back from the block. filter_photos narrows the
' photo list to images near the chosen GCP, and perfrom_marker_QA drops empty blocks and adds a
' gcp line with coordinates to each block. The upload button authenticates, shows the account
' dialog, and runs start_upload on a background thread.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Net.Http
Imports DotSpatial.Projections
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Collections
Imports System.Drawing.Drawing2D

Partial Public Class VerityCloud
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set by apply_marker: True when it opened a new marker block, False when it appended an image
    ''' line to an open one.
    ''' </summary>
    Dim marker_added As Boolean
    ''' <summary>
    ''' The whole marker document, one string per line; every lookup below finds a block by a
    ''' substring match on these lines.
    ''' </summary>
    Dim mark_list As New ArrayList
    Dim mark_id As Integer
    ''' <summary>
    ''' Shared fields are set by user_auth and the upload button, so other forms can read the
    ''' session without a reference to this one.
    ''' </summary>
    Public Shared selected_project As String
    Public Shared uid As String
    Public Shared token As String
    ''' <summary>
    ''' Written only by check_marker; apply_marker reads it to choose between opening a new block
    ''' and appending to the last one.
    ''' </summary>
    Dim has_start As Boolean
    Public Shared user_email As String
    Public Shared user_password As String
    Public Shared desktop_upload As Boolean
    Public Shared custom_cs As Boolean

    Friend WithEvents image_label As Label
    Friend WithEvents prjname As TextBox
    Friend WithEvents username As TextBox
    Friend WithEvents pass As TextBox
    Friend WithEvents UploadProgressBar As ProgressBar
    Friend WithEvents upload_button As Button


    ''' <summary>
    ''' Returns the names of the images whose projected horizontal position is near the GCP and
    ''' whose height differs from it by at least 20 units. If the GCP is more than 30000 units away
    ''' on the first projected axis, the result is the single string "no". Both points are projected
    ''' with the image's own UTM zone, so their coordinates are comparable.
    ''' </summary>
    Function filter_photos(lat As Double, lng As Double, ht As Double) As ArrayList
        Dim cords_list As New ArrayList
        Dim approx_point(1) As Double
        Dim img_pos(0) As Double
        Dim projStr As String
        Dim imgz As Image
        Dim lon As Double
        Dim img_cords(1) As Double
        Dim calib_str As String = ""
        Dim imglon As Double
        Dim imglat As Double
        Dim approx_pt2(1) As Double
        Dim imgAlt As Double
        For a As Integer = 0 To ImageGridView.RowCount - 1 Step 1
            ' Rows with an empty name cell are skipped, such as the grid's blank new-row line.
            If ImageGridView.Item(0, a).Value <> Nothing Then
                imglon = ImageGridView.Item(2, a).Value
                imglat = ImageGridView.Item(3, a).Value
                imgAlt = ImageGridView.Item(4, a).Value
                ' Column 3 goes to index 0 and column 2 to index 1; to_projected receives them in
                ' that order.
                img_cords(0) = imglat
                img_cords(1) = imglon
                img_pos(0) = imgAlt
                ' Feet are converted to metres before projecting; 0.3048 is the exact factor.
                If image_coords_form.feet_img = True Then
                    img_pos(0) = img_pos(0) * 0.3048
                End If
                If imglon < 0 Then
                    calib_str = " +south"
                Else
                    calib_str = ""
                End If
                ' Zone from the value read into imglat, e.g. 10 gives Int(190/6)+1 = 31+1 = 32.
                Dim zone As Double = Int((180 + imglat) / 6) + 1

                If custom_cs = False Then
                    projStr = "+proj=utm +zone=" & zone.ToString & calib_str & " +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                Else
                    ' With a custom coordinate system, to_projected gets an empty projection
                    ' string.
                    projStr = ""
                End If
                Dim c_p() As Double
                c_p = image_coords_form.to_projected(projStr, img_cords, img_pos)
                ' After this point imglat and imglon hold projected coordinates, and imgAlt is
                ' taken from img_pos(0) as it stands after the call.
                imglat = c_p(0)
                imglon = c_p(1)
                imgAlt = img_pos(0)

                ' The GCP is passed as (lng, lat), the same order as the image pair, and is
                ' projected with the image's projStr rather than its own zone.
                approx_point(0) = lng
                approx_point(1) = lat
                img_pos(0) = ht
                If image_coords_form.feet_gcp = True Then
                    img_pos(0) = img_pos(0) * 0.3048
                End If
                If custom_cs = False Then
                    Dim c_p2() As Double
                    c_p2 = image_coords_form.to_projected(projStr, approx_point, img_pos)
                    approx_pt2(0) = c_p2(0)
                    approx_pt2(1) = c_p2(1)
                    ' lon holds the GCP height here, not a longitude; the height test below
                    ' compares it with imgAlt.
                    lon = img_pos(0)
                Else
                    approx_pt2(0) = approx_point(0)
                    approx_pt2(1) = approx_point(1)
                    lon = img_pos(0)
                End If
                ' Search radius: 400/3 ≈ 133.33 when GCP values are in feet, else 500/12.5 = 40.
                Dim offset As Double
                If image_coords_form.feet_gcp = True Then
                    offset = 400 / 3
                Else
                    offset = 500 * (1 / 12.5)
                End If
                ' A gap over 30000 on the first axis aborts the whole scan at the first image that
                ' shows it, and the caller treats "no" as no result.
                If Math.Abs(imglat - approx_pt2(0)) > 30000 Then
                    MessageBox.Show("GCP coordinates do not belong to the project area, please check the coordinates and try again.", "Warning!")
                    cords_list.Add("no")
                    Return cords_list
                Else

                    ' Example in metres: image at (500100, 4000020, height 120) and GCP at
                    ' (500080, 4000000, height 30). Both gaps are 20 < 40 and the heights differ
                    ' by 90 ≥ 20, so the image is kept.
                    If Not (Math.Abs(imgAlt - lon) < 20) AndAlso (Math.Abs(imglat - approx_pt2(0)) < offset And Math.Abs(imglon - approx_pt2(1)) < offset) Then
                        cords_list.Add(ImageGridView.Item(0, a).Value)
                    End If
                End If
            End If
        Next
        Return cords_list
    End Function
    ''' <summary>
    ''' apply_marker must run before image_label and p change, because it records the pending mark
    ''' under the previous image name and position.
    ''' </summary>
    Private Sub ListView1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListView1.SelectedIndexChanged
        Dim image_ras As Image
        If Not ListView1.FocusedItem Is Nothing Then
            If marked = True And mark_accepted = False Then
                apply_marker()
            End If
            Dim img_name As String = ListView1.FocusedItem.Text
            ListView1.HideSelection = False

            ' The full image is loaded by path; only the list shows thumbnails.
            ImageControl2.Image = System.Drawing.Bitmap.FromFile(img_path & "/" & img_name)
            ImageControl2.fittoscreen()
            image_label.Text = img_name
            ' p is cleared so that check_status leaves it at zero when this image has no saved
            ' mark for the selected GCP.
            p.X = 0
            p.Y = 0
            check_status()
            marked = False
        End If
    End Sub
    Private Sub imagecontrol2_Load_1(sender As Object, e As EventArgs) Handles ImageControl2.Load
        ImageControl2.Cursor = Cursors.Cross
        Dim cunt As Integer
        If My.Computer.FileSystem.FileExists("marks.xml") = True Then
            Dim markcou As Boolean
            Dim imports_txt As String()
            imports_txt = File.ReadAllLines("marks.xml")
            cunt = imports_txt.Count

            If cunt > 5 Then
                mark_list.Clear()
                For k As Integer = 3 To imports_txt.Count - 3 Step 1

                    mark_list.Add(imports_txt(k))
                Next
                undo = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Commits the current click (p on image_label) for the GCP row selected_raw. It tries three
    ''' cases in order: overwrite this image's line in an existing block, insert a line into an
    ''' existing block, or write at the end of the list. If any GCP cell is empty or not numeric,
    ''' CDbl throws and the empty Catch skips the whole step.
    ''' </summary>
    Private Sub apply_marker()
        Dim cor_x As Double
        Dim cor_y As Double
        Dim alt As Double
        Try
            cor_x = CDbl(GCP_GridView.Item(2, selected_raw).Value.ToString)
            cor_y = CDbl(GCP_GridView.Item(1, selected_raw).Value.ToString)
            alt = CDbl(GCP_GridView.Item(3, selected_raw).Value.ToString)
            marked = False
            mark_accepted = True
            ' The order matters: add_existing returns False when the image is already in the
            ' block, so replace_existing must have handled that case first.
            If replace_existing() Then
                Exit Sub
            End If
            If add_existing() Then
                Exit Sub
            End If
            ' This point is reached only when no block matched; check_marker then sets has_start.
            check_marker()
            If has_start = False Then
                Dim entnum As Integer
                entnum = 1
                ' The previous block is left open after it is written, so it is closed here before
                ' a new header is added. The AndAlso skips this for an empty list.
                If mark_list.Count <> 0 AndAlso mark_list(mark_list.Count - 1) <> "</marker>" Then
                    mark_list.Add(" </images>")
                    mark_list.Add("</marker>")
                End If


                marker_added = True


                ' The header carries the row index as its id, and that id is what every later
                ' search matches. The new block stays open for the next GCP to close.
                mark_list.Add("<marker id=" & """" & selected_raw.ToString & """" & " name=" & """" & GCP_GridView.Item(0, selected_raw).Value.ToString & """" & ">")
                mark_list.Add(" <images>")

                mark_list.Add(" <image name=" & """" & image_label.Text & """" & " xpixel=" & """" & p.X.ToString & """ ypixel=" & """" & p.Y.ToString & """/>")

                mark_id += 1
            Else
                marker_added = False
                Dim entnum As Integer = 1


                ' This appends to the list's tail, which matches the block only when that block is
                ' the last and still open.
                mark_list.Add(" <image name=" & """" & image_label.Text & """" & " xpixel=" & """" & p.X.ToString & """ ypixel=" & """" & p.Y.ToString & """/>")
            End If
            marke_inx_changed = False
        Catch

        End Try

    End Sub


    ''' <summary>
    ''' Sets has_start to True if any line holds the header for selected_raw. An empty list also
    ''' raises marke_inx_changed.
    ''' </summary>
    Private Sub check_marker()
        If mark_list.Count = 0 Then

            marke_inx_changed = True
            has_start = False

            Exit Sub
        End If
        For Each entr In mark_list
            ' The closing quote in the pattern keeps id "1" from matching id "12".
            If entr.ToString.Contains("marker id=" & """" & selected_raw.ToString & """") Then

                has_start = True
                Exit Sub
            Else

                has_start = False
            End If


        Next
    End Sub
    ''' <summary>
    ''' Overwrites the pixel position on the first line in the selected GCP's block that contains
    ''' the current image name. Returns True if it did so.
    ''' </summary>
    Function replace_existing() As Boolean
        Dim ind_ As Integer
        ind_ = 0
        Dim replaced As Boolean
        replaced = False
        Dim st_index As Integer

        Dim end_index As Integer
        For Each entr In mark_list
            If entr.ToString.Contains("marker id=" & """" & selected_raw.ToString & """") Then
                st_index = ind_
                end_index = 0
                ' The block ends at the first "</marker>" from its header, or at the last list
                ' element when the block is still open.
                For k = st_index To mark_list.Count - 1 Step 1
                    If mark_list(k).ToString.Contains("</marker>") Then
                        end_index = k
                        Exit For
                    Else
                        end_index = mark_list.Count - 1
                    End If
                Next
                For b = st_index To end_index Step 1
                    If mark_list(b).ToString.Contains(image_label.Text) Then

                        ' The method returns right after changing mark_list, so the For Each
                        ' enumerator, which fails once the ArrayList changes, is never advanced
                        ' again.
                        mark_list.RemoveAt(b)
                        mark_list.Insert(b, " <image name=" & """" & image_label.Text & """" & " xpixel=" & """" & p.X.ToString & """ ypixel=" & """" & p.Y.ToString & """/>")
                        replaced = True
                        Return replaced
                    End If
                Next


            End If
            ind_ += 1
        Next
        Return replaced
    End Function
    ''' <summary>
    ''' Adds the current image to the selected GCP's existing block. Returns False when there is no
    ''' block or the image is already in it.
    ''' </summary>
    Private Function add_existing()
        Dim ind_ As Integer
        ind_ = 0
        Dim rep_img As Boolean
        rep_img = False
        Dim st_index As Integer

        Dim end_index As Integer
        For Each entr In mark_list
            If entr.ToString.Contains("marker id=" & """" & selected_raw.ToString & """") Then
                st_index = ind_
                end_index = 0
                For k = st_index To mark_list.Count - 1 Step 1
                    If mark_list(k).ToString.Contains("</marker>") Then
                        end_index = k
                        Exit For
                    Else
                        end_index = mark_list.Count - 1
                    End If
                Next
                For b = st_index To end_index Step 1
                    If mark_list(b).ToString.Contains(image_label.Text) Then
                        rep_img = False
                        Return False
                    End If
                Next
                ' st_index + 2 places the line just after the header and its " <images>" line, so
                ' new images go first in the block. The method returns at once, so the enumeration
                ' stops before the list change can affect it.
                mark_list.Insert(st_index + 2, " <image name=" & """" & image_label.Text & """" & " xpixel=" & """" & p.X.ToString & """ ypixel=" & """" & p.Y.ToString & """/>")
                rep_img = True
                Return True
            End If
            rep_img = False
            ind_ += 1
        Next
        Return rep_img
    End Function
    Private Sub perform_paint()

    End Sub
    Private Sub get_selected_gcp()

    End Sub
    ''' <summary>
    ''' Restores the saved mark of the current image for the selected GCP. It centres the view near
    ''' it at zoom 1.5 and enables Cancel_mark; when there is no saved mark, Cancel_mark ends
    ''' disabled and p ends at zero.
    ''' </summary>
    Private Sub check_status()
        Dim cnt As Integer
        cnt = 0
        Dim pnt As Point

        Dim st_index As Integer

        Dim end_index As Integer
        For Each entr In mark_list
            If entr.ToString.Contains("marker id=" & """" & selected_raw.ToString & """") Then
                st_index = cnt
                end_index = 0
                For k = st_index To mark_list.Count - 1 Step 1
                    If mark_list(k).ToString.Contains("</marker>") Then
                        end_index = k
                        Exit For
                    Else
                        end_index = mark_list.Count - 1
                    End If
                Next
                For b = st_index To end_index Step 1
                    If mark_list(b).ToString.Contains(image_label.Text) Then

                        Dim s_pt As String
                        Dim st_ind, end_ind As Integer
                        ' For ' <image name="a.jpg" xpixel="120" ypixel="45"/>': +8 skips
                        ' 'xpixel="', and -2 before "ypixel=" drops '" ', which yields "120".
                        st_ind = mark_list(b).ToString.IndexOf("xpixel=") + 8
                        end_ind = mark_list(b).ToString.IndexOf("ypixel=") - 2
                        s_pt = mark_list(b).ToString.Substring(st_ind, end_ind - st_ind)
                        Dim x_loc As Int16
                        Dim x_loc_s As String
                        Dim y_loc As Int16
                        Dim y_loc_s As String
                        x_loc_s = s_pt
                        ' Convert.ToInt16 accepts only whole numbers from -32768 to 32767 and
                        ' throws otherwise; there is no Try here.
                        x_loc = System.Convert.ToInt16(x_loc_s)
                        st_ind = mark_list(b).ToString.IndexOf("ypixel=") + 8
                        ' -1 before "/>" drops the closing quote, yielding "45".
                        end_ind = mark_list(b).ToString.IndexOf("/>") - 1
                        s_pt = mark_list(b).ToString.Substring(st_ind, end_ind - st_ind)
                        y_loc_s = s_pt
                        y_loc = System.Convert.ToInt16(y_loc_s)
                        ' Example: a control 800 wide gives 800/2.5 = 320, so a mark at x=1000
                        ' sets origin x to 680.
                        pnt.X = CInt(x_loc - (ImageControl2.Width / 2.5))
                        pnt.Y = CInt(y_loc - (ImageControl2.Height / 2.5))

                        p.X = CInt(x_loc)
                        p.Y = CInt(y_loc)

                        ImageControl2.Origin = pnt
                        ImageControl2.ZoomFactor = 1.5
                        perform_paint()
                        Cancel_mark.Enabled = True
                        Exit Sub

                    Else
                        ' This runs for every non-matching line, including the header, but a later
                        ' match re-enables the button and exits.
                        Cancel_mark.Enabled = False
                        p.X = 0
                        p.Y = 0
                        perform_paint()
                    End If


                Next
            End If
            cnt += 1
        Next
    End Sub
    Private Sub undo_mark()

    End Sub
    ''' <summary>
    ''' Removes the current image's line from the selected GCP's block. undo stays True if nothing
    ''' was removed. An emptied block is cleared later by remove_empty_marks.
    ''' </summary>
    Private Sub Cancel_mark_Click(sender As Object, e As EventArgs) Handles Cancel_mark.Click
        Dim cnt As Integer
        cnt = 0
        undo = True
        ImageControl2.Refresh()
        Dim st_index As Integer
        Dim end_index As Integer
        For Each entr In mark_list
            If entr.ToString.Contains("marker id=" & """" & selected_raw.ToString & """") Then
                st_index = cnt
                end_index = 0
                For k = st_index To mark_list.Count - 1 Step 1
                    If mark_list(k).ToString.Contains("</marker>") Then
                        end_index = k
                        Exit For
                    Else
                        end_index = mark_list.Count - 1
                    End If
                Next
                For b = st_index To end_index Step 1
                    If mark_list(b).ToString.Contains(image_label.Text) Then
                        ' Exiting right after RemoveAt means the For Each enumerator is not
                        ' advanced after the list changes.
                        mark_list.RemoveAt(b)
                        undo = False
                        Exit Sub
                    End If

                Next
            End If
            cnt += 1
        Next
    End Sub
    ''' <summary>
    ''' Deletes whole marker blocks that have no "image name" line. The blocks are only recorded
    ''' during the scan, because the list cannot change while For Each runs over it.
    ''' </summary>
    Private Sub remove_empty_marks()
        Dim ind_ As Integer
        ind_ = 0
        Dim end_index As Integer

        Dim st_index As Integer
        Dim imgexist As Boolean
        Dim start_end As New ArrayList
        Dim ind_end As Integer = mark_list.Count - 1
        For Each entr In mark_list
            If entr.ToString.Contains("marker id=") Then

                st_index = ind_
                For k = st_index To mark_list.Count - 1 Step 1
                    If mark_list(k).ToString.Contains("</marker>") Then
                        end_index = k
                        Exit For

                    End If
                Next

                For k = st_index To end_index Step 1
                    If mark_list(k).ToString.Contains("image name") Then

                        imgexist = True
                        Exit For
                    Else
                        imgexist = False
                    End If

                Next

                If imgexist = False Then
                    ' Start and end are stored as pairs. For example, an empty block at 0..4 adds
                    ' 0 and 4, and RemoveRange(0, 5) later removes it.
                    start_end.Add(st_index)
                    start_end.Add(end_index)
                End If


            End If
            ind_ += 1
        Next
        ' Empty blocks are removed after the loop, last first, so the earlier positions still hold.
        For k = start_end.Count - 2 To 0 Step -2
            mark_list.RemoveRange(start_end(k), start_end(k + 1) - start_end(k) + 1)
        Next

    End Sub
    Private Sub imagecontrol2_Paint(g As Graphics) Handles ImageControl2.PaintOverlay
    End Sub

    ''' <summary>
    ''' Rebuilds the thumbnail list. When checked, it shows only the images filter_photos returns
    ''' for the selected GCP; when unchecked, it shows every .jpg in Thumbs. Any exception ends the
    ''' rebuild silently, which can leave the list partly filled.
    ''' </summary>
    Private Sub Filter_by_gcp_CheckedChanged(sender As Object, e As EventArgs) Handles Filter_by_gcp.CheckedChanged
        Dim imageList1 As New ImageList
        If GCP_GridView.SelectedRows.Count = 0 Then
            Exit Sub
        End If
        Try
            ' GCP columns are passed as lat = column 1, lng = column 2 and height = column 3.
            If Filter_by_gcp.Checked = True And GCP_GridView.SelectedRows.Count <> 0 Then

                photolist.Clear()
                photolist = filter_photos(CDbl(GCP_GridView(1, selected_raw).Value), CDbl(GCP_GridView(2, selected_raw).Value), CDbl(GCP_GridView(3, selected_raw).Value))
                ' AndAlso ensures photolist(0) is read only when the list has an item.
                If photolist.Count <> 0 AndAlso photolist(0) <> "no" Then
                    ListView1.Clear()
                    ListView1.LargeImageList = imageList1
                    Me.ListView1.LargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
                    ' Integer division of the sizes gives 100 by 80 thumbnails.
                    imageList1.ImageSize = New Size(200 / 2, 160 / 2)
                    Dim it As Integer
                    it = 0
                    Dim lstitem As New ListViewItem
                    For Each entr In photolist

                        Dim lvphotos As Image = Bitmap.FromFile(img_path + "/Thumbs/" + entr)

                        ' A clone is stored so the loaded bitmap can be disposed and its file
                        ' released. DoEvents keeps the form responsive while many files load.
                        imageList1.Images.Add(lvphotos.Clone)
                        ListView1.Items.Add(entr, it)
                        Application.DoEvents()

                        it += 1
                        lvphotos.Dispose()
                    Next
                Else
                    ListView1.Clear()
                    ImageControl2.Image = Nothing
                End If


            Else
                ListView1.Clear()
                imageList1.Images.Clear()
                ListView1.LargeImageList = imageList1
                Me.ListView1.LargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
                imageList1.ImageSize = New Size(200 / 2, 160 / 2)
                Dim myphotos() As IO.FileInfo
                Dim mydirec As New IO.DirectoryInfo(img_path & "\Thumbs")

                ' ToLower makes the extension check case-insensitive, so ".JPG" files are
                ' included.
                myphotos = mydirec.GetFiles().Where(Function(x) x.Extension.ToLower() = ".jpg").ToArray()
                Dim it As Integer
                it = 0

                For Each photo_file In myphotos

                    Dim lvphotos As Image = Bitmap.FromFile(img_path & "/Thumbs/" & photo_file.ToString())

                    imageList1.Images.Add(lvphotos.Clone)
                    ListView1.Items.Add(photo_file.ToString, it)
                    Application.DoEvents()

                    lvphotos.Dispose()
                    it += 1

                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the image prevents a photo from being shown against a GCP it was not marked for.
    ''' </summary>
    Private Sub GCP_GridView_SelectionChanged(sender As Object, e As EventArgs) Handles GCP_GridView.SelectionChanged
        ImageControl2.Image = Nothing
        AddHandler GCP_GridView.CellContentClick, AddressOf Me.get_selected_gcp
    End Sub


    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click

        ImageControl2.ZoomIn()

    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        ImageControl2.ZoomOut()
    End Sub

    ''' <summary>
    ''' Forwards every cell click to the content-click handler, so clicks on cell padding act the
    ''' same as clicks on the content.
    ''' </summary>
    Private Sub GCP_GridView_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles GCP_GridView.CellClick
        GCP_GridView_CellContentClick(sender, e)
    End Sub

    Private Sub import_imgcoords_Click(sender As Object, e As EventArgs) Handles import_imgcoords.Click
        ' Both flags are set before the image check, so they change even when the dialog is not
        ' shown.
        gcp_coords = False
        img_coords = True
        If ImageGridView.Rows.Count = 0 Then
            MessageBox.Show("Import images first then try again.", "No Images Loaded!")
            Exit Sub
        End If
        image_coords_form.ShowDialog()

    End Sub
    ''' <summary>
    ''' Prepares the marks for output. It removes empty blocks, then adds a gcp line with the GCP's
    ''' geographic position and checkpoint flag to each block that has none, just before its
    ''' "&lt;/marker&gt;". The work is done on a clone because mark_list is being enumerated. Any
    ''' exception leaves mark_list as remove_empty_marks left it.
    ''' </summary>
    Private Sub perfrom_marker_QA()
        Dim ind_ As Integer
        ind_ = 0
        remove_empty_marks()
        Dim cloned_mark_list As Object
        cloned_mark_list = mark_list.Clone
        Dim st_index As Integer
        Dim end_index As Integer

        Dim gcp_id As Short
        Dim txtcoord(1) As Double
        Dim txtalt(0) As Double
        Dim lat_ As Double
        Dim long_ As Double
        gcp_id = 0


        Dim alt_ As Double
        Dim gcp_inm As Boolean
        gcp_inm = False
        Dim chkpnt As String = "false"
        Try
            For Each entr In mark_list
                gcp_inm = False
                If entr.ToString.Contains("marker id=") Then

                    st_index = ind_
                    For k = st_index To mark_list.Count - 1 Step 1
                        If mark_list(k).ToString.Contains("</marker>") Then
                            end_index = k
                            Exit For
                        Else
                            ' A block that already has a gcp line gets no second one, so running
                            ' the check again adds nothing.
                            If mark_list(k).ToString.Contains("gcp") Then
                                gcp_inm = True
                            End If

                        End If
                    Next
                    Dim gcp_list_cord As String
                    Dim gcp_row As Short
                    ' For '<marker id="7" name="P7">': "marker id=" is at 1 and +11 gives 12,
                    ' while "name=" is at 15 and 15-2 = 13, so one character, "7", is read as the
                    ' row.
                    gcp_row = Convert.ToInt16(mark_list(st_index).ToString.Substring(mark_list(st_index).ToString.IndexOf("marker id=") + 11, (mark_list(st_index).ToString.IndexOf("name=")) - 2 - ((mark_list(st_index).ToString.IndexOf("marker id=")) + 11)))
                    If custom_cs = True Then
                        txtcoord(0) = CDbl(GCP_GridView.Item(2, gcp_row).Value)
                        txtcoord(1) = CDbl(GCP_GridView.Item(1, gcp_row).Value)
                        txtalt(0) = CDbl(GCP_GridView.Item(3, gcp_row).Value)
                        Dim rep_cord(1) As Double


                        Dim calib_str As String = ""
                        ' In a custom coordinate system, grid values are converted to
                        ' longitude/latitude with an empty projection string. Altitude is
                        ' converted from feet and rounded to 2 decimals with ties away from zero.
                        Dim geocord() As Double = image_coords_form.to_geographic("", txtcoord, txtalt)
                        long_ = geocord(0)
                        lat_ = geocord(1)
                        alt_ = CDbl(GCP_GridView.Item(3, gcp_row).Value)
                        If image_coords_form.feet_gcp = True Then
                            alt_ = alt_ * (0.3048)
                        End If
                        alt_ = Math.Round(alt_, 2, MidpointRounding.AwayFromZero)
                    Else

                        long_ = CDbl(GCP_GridView.Item(2, gcp_row).Value)
                        lat_ = CDbl(GCP_GridView.Item(1, gcp_row).Value)
                        alt_ = CDbl(GCP_GridView.Item(3, gcp_row).Value)
                    End If
                    ' The checkpoint value is the inverse of column 4: a ticked row writes
                    ' "false".
                    If GCP_GridView.Item(4, gcp_row).Value = True Then
                        chkpnt = "false"
                    Else
                        chkpnt = "true"
                    End If
                    gcp_list_cord = "<gcp long=" & """" & long_.ToString & """ lat=" & """" & lat_.ToString & """ alt=" & """" & alt_.ToString _
                        & """ checkpoint=" & """" & chkpnt & """" & "/>"

                    If gcp_inm = False Then

                        ' Each earlier insert shifts later positions in the clone by one, so
                        ' gcp_id is added. With blocks closing at 4 and 9, inserts land at 4 and
                        ' 10, which is each block's "</marker>" at that moment.
                        cloned_mark_list.Insert(end_index + gcp_id, gcp_list_cord)
                        gcp_id += 1

                    End If

                End If


                ind_ += 1
            Next
            mark_list.Clear()
            mark_list = cloned_mark_list.Clone()
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' An upload starts only after a successful login; an empty token stops it before the account
    ''' dialog opens.
    ''' </summary>
    Private Sub initialize()
        user_auth()
        If token = "" Then Exit Sub
        account_form_desktop.prjname_label.Text = prjname.Text
        account_form_desktop.imgs_no_label.Text = ImageGridView.RowCount.ToString
        account_form_desktop.ShowDialog()

    End Sub

    ''' <summary>
    ''' Logs in by POSTing email, password and a fixed vendor value as JSON to the auth endpoint. On
    ''' success the token, user id, project name and credentials go to the shared fields. An empty
    ''' reply or any exception leaves token empty.
    ''' </summary>
    Private Sub user_auth()
        Dim auth_uri As New Uri(My.Settings.FourDMapperApi & "/v1/auth/")
        Dim str As New StringBuilder

        Dim strwr As New StringWriter(str)
        Try

            Using writer As JsonWriter = New JsonTextWriter(strwr)
                writer.Formatting = Formatting.Indented
                writer.WriteStartObject()
                writer.WritePropertyName("email")
                writer.WriteValue(username.Text)
                writer.WritePropertyName("password")
                writer.WriteValue(pass.Text)
                writer.WritePropertyName("vendor")

                writer.WriteValue("PPK")
                writer.WriteEnd()

            End Using

            ' The JSON text is sent as UTF-8 bytes with an application/json content type.
            Dim data As Byte() = Encoding.UTF8.GetBytes(str.ToString)

            Dim results = SendRequest(auth_uri, data, "application/json", "POST")
            If results = "" Then
                MessageBox.Show("Invalid user name or password", "Error!")
                token = ""
                Exit Sub
            End If
            Dim deserializedProduct = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(results)

            token = deserializedProduct("authToken")
            uid = deserializedProduct("userId")
            selected_project = prjname.Text
            user_email = username.Text
            user_password = pass.Text

        Catch ex As Exception
            token = ""
        End Try

    End Sub

    ''' <summary>
    ''' Reads the account "balance" with the session token in the X-Authentication header. It
    ''' returns a Double on success and an empty string on any failure, so callers must handle both
    ''' types.
    ''' </summary>
    Function get_user_credit()

        Dim request_account As HttpWebRequest = WebRequest.Create(My.Settings.FourDMapperApp & "/v1/user/account")
        request_account.Headers.Add("X-Authentication", token)
        ' TCP keep-alive starts after 1000 ms idle and probes every 5000 ms; a request not
        ' answered within 30 seconds throws and yields "".
        request_account.ServicePoint.SetTcpKeepAlive(True, 1000, 5000)
        request_account.KeepAlive = True
        request_account.Timeout = 30000
        Dim credit As Double
        Try
            Using responsecredit As System.IO.Stream = request_account.GetResponse().GetResponseStream()
                Dim stream_response As New StreamReader(responsecredit)
                Dim datacredit_string As String = stream_response.ReadToEnd
                stream_response.Close()
                Dim Datacredit As Newtonsoft.Json.Linq.JToken = JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(datacredit_string)
                credit = Datacredit("balance")

                responsecredit.Close()
            End Using
        Catch ex As Exception
            Return ""
        End Try
        Return credit


    End Function


    ''' <summary>
    ''' The button is disabled during login and dialog and enabled again on each early exit. After a
    ''' successful start it stays disabled, so a second upload cannot begin meanwhile.
    ''' </summary>
    Private Sub upload_button_Click(sender As Object, e As EventArgs) Handles upload_button.Click
        desktop_upload = True
        UploadProgressBar.Value = 0
        upload_button.Enabled = False

        initialize()

        If account_form_desktop.Continue_ = False Then upload_button.Enabled = True : Exit Sub
        ' The project name is checked only after login and the account dialog have run.
        If prjname.Text = "" Then MessageBox.Show("Please enter the project name.", "Project Name is Required!") : upload_button.Enabled = True : Exit Sub

        Dim upload_proccess As New Thread(AddressOf start_upload)
        ' The maximum is one step per image row plus one.
        UploadProgressBar.Maximum = ImageGridView.RowCount + 1
        ' As a background thread, the upload does not keep the process alive after the form
        ' closes.
        upload_proccess.IsBackground = True
        upload_proccess.Start()
    End Sub
End Class
