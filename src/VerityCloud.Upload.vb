' Prepares a set of photos on this form and submits them for cloud photogrammetry processing. It
' can export ground-control markers, geotag the photos, create a photo scene, send each image and
' the control file, and then start processing. start_upload writes marks.xml from mark_list, runs
' exiftool geotagging if needed, copies the login fields from the text boxes and calls to_4dm.
' to_4dm authenticates, creates the scene, logs the job to pq.txt and uploads every ImageGridView
' row. The shared autodesk_token and scene_id fields carry state between calls, so autodesk_auth
' and autodesk_create_scene must run before any file upload. to_4dmapper and upload_GCPS store
' files through the FourDMapperApi createUpload, PUT and finishUpload sequence, then pass the
' resulting CDN URL to the photo scene.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class VerityCloud
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Bearer token for every AutodeskApi call. autodesk_auth replaces it, and because it is
    ''' Shared, every instance of the form sees the latest value.
    ''' </summary>
    Public Shared autodesk_token As String
    ''' <summary>
    ''' Sent unencoded as the orthogsd metadata value when the scene is created. Nothing in this
    ''' file assigns it.
    ''' </summary>
    Dim gsd As String
    ''' <summary>
    ''' Photo scene id that autodesk_create_scene sets and every file upload sends as photosceneid.
    ''' If scene creation fails, it keeps its previous value.
    ''' </summary>
    Public Shared scene_id As String
    ''' <summary>
    ''' start_upload reads this flag to decide whether to offer geotagging before uploading. Nothing
    ''' in this file sets it.
    ''' </summary>
    Public Shared geotagged As Boolean

    Friend WithEvents update_button As Button
    Friend WithEvents Label19 As Label
    Friend WithEvents PictureBox1 As PictureBox

    ''' <summary>
    ''' Runs the whole upload. Errors thrown inside the Try reset the UI and show the exception
    ''' message. autodesk_auth and autodesk_create_scene run before the Try, so an exception they
    ''' let through skips that reset. UI changes go through BeginInvoke so they run on the controls'
    ''' thread.
    ''' </summary>
    Sub to_4dm()

        ' authurl is built here but never used in this method.
        Dim authurl As New Uri(My.Settings.FourDMapperApi & "/v1/auth/")
        upload_button.BeginInvoke(New u(Sub()
                                            upload_button.ForeColor = Color.Black
                                            upload_button.Text = "Uploading..."
                                            upload_button.Enabled = False
                                        End Sub))
        ' The token must exist before the scene is created: autodesk_create_scene exits without
        ' doing anything when autodesk_token is empty.
        autodesk_auth()
        autodesk_create_scene()

        ' Adds one "project,sceneid,rowcount" record per run to pq.txt. When the file already
        ' exists, an empty line is written before the record.
        If My.Computer.FileSystem.FileExists("pq.txt") = True Then
            Using sw As StreamWriter = File.AppendText("pq.txt")
                sw.WriteLine("")
                sw.WriteLine(selected_project + "," + scene_id + "," + ImageGridView.RowCount.ToString)
            End Using
        Else
            Dim file As System.IO.StreamWriter
            file = My.Computer.FileSystem.OpenTextFileWriter("pq.txt", False)
            file.WriteLine(selected_project + "," + scene_id + "," + ImageGridView.RowCount.ToString)
            file.Close()
        End If

        ' Sets the Tag of update_button to 0 before uploads begin; nothing else in this file reads
        ' it.
        update_button.Tag = 0

        UploadProgressBar.BeginInvoke(New u(Sub()
                                                UploadProgressBar.Visible = True
                                            End Sub))
        Try

            ' Uploads the rows in order, and the row index doubles as the file index. For example,
            ' 25 rows give i from 0 to 24.
            For i = 0 To ImageGridView.RowCount - 1
                Dim uploaded As Integer = i + 1
                ' Each iteration holds its own image name, so the label lambda shows this image's
                ' name whenever it runs.
                Dim imgName As String = ImageGridView(0, i).Value
                ' For example, with 5 rows, i = 2 gives 2/4*100 = 50. A single row shows 100.
                Dim value As Double = If(ImageGridView.RowCount > 1, i / (ImageGridView.RowCount - 1) * 100, 100)
                ' Rounds to two decimals for the label. For example, 7 rows and i = 1 give 16.666…
                ' which becomes 16.67.
                value = Math.Round(value, 2, MidpointRounding.AwayFromZero)
                Label19.BeginInvoke(New u(Sub()
                                              Label19.Text = value.ToString & " ℅ Done: " + imgName
                                          End Sub))
                Me.BeginInvoke(New u(Sub()
                                         ' Queued after the label update, so when it runs it
                                         ' normally copies the new progress text into the window
                                         ' title.
                                         Me.Text = "(Uploading) " + Label19.Text
                                     End Sub))
                upload_to_autodesk_rest(ImageGridView(0, i).Value, i)
                ' Sets the bar to the count of rows finished, not the percentage. The bar's range
                ' is not set in this file.
                UploadProgressBar.BeginInvoke(New u(Sub()
                                                        UploadProgressBar.Value = uploaded
                                                    End Sub))
                ' Refreshes both logins at i = 0, 10, 20 and so on. upload_to_autodesk_rest
                ' repeats the same check for the same index, so at those rows the token is fetched
                ' twice.
                If i Mod 10 = 0 Then
                    autodesk_auth()
                    user_auth()
                End If
            Next

            ' Waits three seconds after the last image before the control file and processing
            ' calls.
            System.Threading.Thread.Sleep(3000)
            ' The control file is sent only when markers exist and start_upload actually wrote
            ' marks.xml.
            If mark_list.Count <> 0 AndAlso My.Computer.FileSystem.FileExists("marks.xml") Then
                upload_gcps_rest()
            End If

            System.Threading.Thread.Sleep(3000)
            ' Processing starts only after every image and the control file have been submitted to
            ' the same scene_id.
            autodesk_process()
            autodesk_to_4dmapper()
            UploadProgressBar.BeginInvoke(New u(Sub()
                                                    UploadProgressBar.Visible = False
                                                End Sub))
            upload_button.BeginInvoke(New u(Sub()
                                                upload_button.ForeColor = Color.White
                                                upload_button.Enabled = True
                                                upload_button.Text = "Upload"

                                            End Sub))
            Me.BeginInvoke(New u(Sub()
                                     Me.Text = "Photogrammetry Toolkit"
                                 End Sub))
            ' Called directly rather than through BeginInvoke, so it blocks the calling thread
            ' until the user closes it.
            MessageBox.Show("Results will be avialable in your 4DMapper account at " + selected_project + " project.", "Success!")
            Label19.BeginInvoke(New u(Sub()
                                          Label19.Text = "Upload for Processing"
                                      End Sub))
        Catch ex As Exception
            UploadProgressBar.BeginInvoke(New u(Sub()
                                                    UploadProgressBar.Visible = False
                                                End Sub))
            Me.BeginInvoke(New u(Sub()
                                     Me.Text = "Photogrammetry Toolkit"
                                 End Sub))
            upload_button.BeginInvoke(New u(Sub()
                                                upload_button.ForeColor = Color.White
                                                upload_button.Text = "Upload"
                                                upload_button.Enabled = True
                                            End Sub))
            MessageBox.Show(ex.Message, "Error")
        End Try

    End Sub
    ''' <summary>
    ''' Returns the scene's report link, or "" when the response lacks it or any exception occurs.
    ''' No return type is declared, so the result is an Object: on success it holds the scenelink
    ''' JSON token, not a String.
    ''' </summary>
    Function get_report(sid As String)
        Dim request As WebRequest

        ' A GET with format=report against the scene id that is passed in, authorized with the
        ' shared token.
        request = WebRequest.Create(New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/photoscene/" + sid + "?format=report"))
        request.PreAuthenticate = True
        request.Headers.Add("Authorization", "Bearer " & autodesk_token)
        request.ContentType = "application/json"
        request.Method = "GET"

        Try

            Using stream As Stream = request.GetResponse().GetResponseStream()
                Dim reader As StreamReader = New StreamReader(stream)
                Dim responseText = reader.ReadToEnd()
                reader.Close()
                stream.Close()
                Dim root = JsonConvert.DeserializeObject(Of JObject)(responseText)
                Dim PhotosceneElement = root("Photoscene")
                Dim textureElement = PhotosceneElement("scenelink")

                ' A missing Photoscene or scenelink member both give "".
                If PhotosceneElement Is Nothing Or textureElement Is Nothing Then
                    Return ""
                Else
                    Return textureElement
                End If
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Entry point for an upload. It writes marks.xml, makes sure the photos are geotagged, then
    ''' hands off to to_4dm.
    ''' </summary>
    Private Sub start_upload()
        ' marks.xml is rewritten only when markers exist, so an older file from an earlier run may
        ' stay on disk otherwise.
        If mark_list.Count <> 0 Then
            Try
                Dim MarkConfig As StreamWriter
                MarkConfig = My.Computer.FileSystem.OpenTextFileWriter("marks.xml", False)
                'Write marker files to XML
                MarkConfig.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                ' The survey header declares WGS84 latitude and longitude in degrees (EPSG 4326),
                ' so the marker entries are expected in that system.
                MarkConfig.WriteLine("<surveydata coordinatesystem=""LL84"" description=""WGS84 datum, Latitude - Longitude; Degrees"" epsgcode=""4326"">")
                MarkConfig.WriteLine("<markers>")
                ' When the last entry is not a closing marker tag, the open images and marker
                ' elements are closed first. Because the tags are added to mark_list itself, a
                ' second call sees "</marker>" last and does not add them again.
                If mark_list(mark_list.Count - 1) <> "</marker>" Then
                    mark_list.Add("</images>")
                    mark_list.Add("</marker>")
                End If
                ' Runs after the closing tags are added and before the list is written, so it sees
                ' the complete marker list.
                perfrom_marker_QA()
                For Each obj In mark_list
                    MarkConfig.WriteLine(obj)
                Next
                MarkConfig.WriteLine("</markers>")
                MarkConfig.WriteLine("</surveydata>")
                MarkConfig.Close()
            Catch
            End Try
        End If
        ' Declining geotagging re-enables the button and ends the upload. Accepting runs the
        ' geotagging and then continues with the upload.
        If geotagged = False Then
            If MessageBox.Show("Photos have to be geotagged before uploading , press 'Ok' to geotag.", "Geotagging Photos!", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                geotag_photos()
            Else
                upload_button.Enabled = True
                upload_button.Text = "Upload and Start Processing"
                Exit Sub
            End If
        End If
        ' selected_project, user_email and user_password are copied from the text boxes before
        ' to_4dm runs.
        user_password = pass.Text
        selected_project = prjname.Text
        user_email = username.Text
        to_4dm()
    End Sub
    'Geotag Photos
    Private Sub geotag_photos()

        Try
            Dim shell
            Dim cmd As String
            Dim g As String
            Dim e As String
            Dim geocfg As StreamWriter

            ' The CSV goes to tmp.txt in the working directory and replaces any earlier copy.
            geocfg = My.Computer.FileSystem.OpenTextFileWriter("tmp.txt", False)
            upload_button.BeginInvoke(New u(Sub()
                                                upload_button.Text = "Geotagging Photos..."
                                            End Sub))

            ' Invoke, unlike the BeginInvoke calls elsewhere, waits until the label has been
            ' updated.
            Label19.Invoke(New u(Sub()
                                     Label19.Text = "Geotagging Photos..."
                                 End Sub))

            ' exiftool's CSV import matches each row to a file through SourceFile and writes the
            ' other columns as the named tags.
            geocfg.WriteLine("SourceFile,XMP:GPSLatitude,XMP:GPSLongitude,XMP:GPSALtitude")

            Dim im_count = 0
            For i = 0 To ImageGridView.RowCount - 1
                e = ImageGridView(0, i).Value ' e.g. P060075.JPG
                ' Comparing a String with Nothing is also true for "", so rows with an empty name
                ' column are skipped.
                If e <> Nothing Then
                    im_count = im_count + 1
                    ' Grid columns 2, 3 and 4 hold latitude, longitude and altitude. Each value is
                    ' written as it appears in the cell.
                    Dim lat As String = ImageGridView.Rows(i).Cells(2).Value
                    Dim lon As String = ImageGridView.Rows(i).Cells(3).Value
                    Dim alt As String = ImageGridView.Rows(i).Cells(4).Value
                    ' Each row's path joins img_path and the file name, so SourceFile names the
                    ' same files that exiftool processes in that folder.
                    geocfg.WriteLine(img_path + "\" + e + "," + lat + "," + lon + "," + alt)
                End If
            Next
            geocfg.Close()
            PictureBox1.BeginInvoke(New u(Sub()
                                              PictureBox1.Visible = True
                                          End Sub))

            ' First pass: imports tmp.txt into every image in img_path. -overwrite_original
            ' replaces the files in place without backup copies.
            g = "exiftool -csv=""tmp.txt"" """ + img_path + """\ -overwrite_original"
            ' Second pass: copies the XMP EXIF values into the GPS group and fills the latitude
            ' and longitude references from exiftool's composite tags. It marks every altitude as
            ' above sea level. This pass needs the first one to have finished.
            cmd = "exiftool ""-GPS:all<XMP-exif:all"" ""-GPS:GPSLongitudeRef<Composite:GPSLongitudeRef"" ""-GPS:GPSLatitudeRef<Composite:GPSLatitudeRef"" ""-gpsaltituderef=above"" """ + img_path + """\ -overwrite_original"
            shell = CreateObject("Wscript.shell")


            ' Window style 0 hides the console window, and True waits for exiftool to exit. This
            ' keeps the two passes in order and lets tmp.txt be complete before the first pass
            ' reads it.
            shell.Run(g, 0, True)
            shell.Run(cmd, 0, True)
            shell = Nothing

            PictureBox1.BeginInvoke(New u(Sub()
                                              PictureBox1.Visible = False
                                          End Sub))
            upload_button.BeginInvoke(New u(Sub()
                                                upload_button.Text = "Geotagging Done."
                                            End Sub))
        Catch
            MessageBox.Show("Unable to geotag!", "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Sends raw bytes and returns the response body. A WebException gives "", and when that error
    ''' response has a non-zero length its body is written to the console. Failures while the
    ''' request stream is opened or written are not caught here.
    ''' </summary>
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim request As WebRequest = WebRequest.Create(uri)
        request.ContentType = contentType
        request.Method = method
        request.ContentLength = jsonDataBytes.Length

        Dim reqStream = request.GetRequestStream()
        reqStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        reqStream.Close()
        Try

            Using stream As Stream = request.GetResponse().GetResponseStream()
                Dim reader As StreamReader = New StreamReader(stream)
                Dim responseText = reader.ReadToEnd()
                reader.Close()
                stream.Close()
                Return responseText
            End Using
        Catch ex As WebException
            Dim response = ex.Response
            ' ContentLength is a Long and is converted to Boolean, so only a length of exactly
            ' zero skips reading the body.
            If response IsNot Nothing AndAlso response.ContentLength Then
                Using stream = ex.Response.GetResponseStream()
                    Using reader = New StreamReader(stream)
                        Dim errorText = reader.ReadToEnd()
                        Console.WriteLine(errorText)
                    End Using
                End Using
            End If
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Like SendRequest, but it also sends the token field in an X-Authentication header and
    ''' catches nothing, so any HTTP or network error reaches the caller.
    ''' </summary>
    Private Function post(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim request As WebRequest = WebRequest.Create(uri)
        request.ContentType = contentType
        request.Method = method
        request.Headers.Add("X-Authentication", token)
        request.ContentLength = jsonDataBytes.Length

        Dim strm = request.GetRequestStream()
        strm.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        strm.Close()

        Dim stream As Stream = request.GetResponse().GetResponseStream(),
        reader = New StreamReader(stream),
        responseText = reader.ReadToEnd()

        reader.Close()
        stream.Close()

        Return responseText

    End Function


    ''' <summary>
    ''' Stores one image through the FourDMapperApi and then registers its CDN URL with the photo
    ''' scene. Each failed PUT asks for a new upload slot and tries again, with at most 12 attempts.
    ''' </summary>
    Private Sub to_4dmapper(filename As String, img_count As Integer)
        ' Declared before the TryAgain label, so the count of failed PUTs survives each jump back.
        Dim x As Integer = 0
        'begin upload
        Dim sb = New StringBuilder()
        Dim jw As JsonWriter = New JsonTextWriter(New StringWriter(sb))
        ' This limit is process-wide and raises how many connections may be open to one host for
        ' every later request.
        System.Net.ServicePointManager.DefaultConnectionLimit = 400
        Using (jw)
            jw.Formatting = Formatting.Indented


            jw.WriteStartObject()
            jw.WritePropertyName("userId")
            jw.WriteValue(uid)
            jw.WritePropertyName("name")
            jw.WriteValue(filename)
            jw.WritePropertyName("contentType")
            jw.WriteValue("photo-dzi")
            ' The project folder is added only when a project is chosen; "Site A" becomes "Site
            ' A/Photos".
            If selected_project <> "" Then
                jw.WritePropertyName("projectName")
                jw.WriteValue(selected_project + "/Photos")
            End If
            jw.WriteEnd()

        End Using

        Dim data As Byte() = Encoding.UTF8.GetBytes(sb.ToString())
        Dim response As String
        Dim createUploadUrl As Uri = New Uri(My.Settings.FourDMapperApi & "/v1/createUpload")
' Every retry jumps here and posts createUpload again, so each attempt gets a new uploadId and
' uploadUrl.
TryAgain:
        ' post raises any HTTP error, and a response missing uploadId or uploadUrl throws a
        ' KeyNotFoundException. Either way the exception leaves this method.
        Dim jsonResponse = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(post(createUploadUrl, data, "application/json", "POST"))
        Dim uploadId = jsonResponse("uploadId")
        Dim uploadUrl = jsonResponse("uploadUrl")


        Dim request = DirectCast(WebRequest.Create(uploadUrl), HttpWebRequest)
        request.Method = "PUT"
        request.ContentType = "application/octet-stream"


        UploadProgressBar.BeginInvoke(New u(Sub()
                                                UploadProgressBar.Visible = True

                                            End Sub))
        request.KeepAlive = True
        ' 600000 ms is ten minutes, applied to opening the request stream and getting the
        ' response.
        request.Timeout = 600000

        Using stream As Stream = request.GetRequestStream()
            Using input As New FileStream(img_path + "\" + filename, FileMode.Open, FileAccess.Read)
                ' A VB array bound is the last index, so this buffer holds 4097 bytes.
                Dim buffer As Byte() = New Byte(4096) {}
                Dim bytesRead As Integer = input.Read(buffer, 0, buffer.Length)
                While bytesRead > 0
                    stream.Write(buffer, 0, bytesRead)


                    bytesRead = input.Read(buffer, 0, buffer.Length)
                    ' DoEvents handles pending window messages between chunks of a large file.
                    System.Windows.Forms.Application.DoEvents()
                End While

                System.Windows.Forms.Application.DoEvents()
            End Using
        End Using
        ' Response

        Dim status As HttpStatusCode = CType(0, HttpStatusCode)
        ' status stays 0 when the request fails without any HTTP response, so that case is treated
        ' as a failure and retried.
        Try
            Using resp = DirectCast(request.GetResponse(), HttpWebResponse)
                status = resp.StatusCode
            End Using
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                status = DirectCast(ex.Response, HttpWebResponse).StatusCode
                ex.Response.Close()
            End If
        End Try
        ' The count goes up once per failed PUT. The 12th failure shows the message and returns
        ' without calling finishUpload, and the 11 earlier ones each wait five seconds.
        If status <> HttpStatusCode.OK Then
            x = x + 1
            If x >= 12 Then
                MessageBox.Show("No Internet Connection.", "Warning!")
                Exit Sub
            End If
            Threading.Thread.Sleep(5000)
            GoTo TryAgain

        End If
        If status = HttpStatusCode.OK Then
            sb = New StringBuilder()
            jw = New JsonTextWriter(New StringWriter(sb))
            Using (jw)
                jw.Formatting = Formatting.Indented


                jw.WriteStartObject()
                jw.WritePropertyName("userId")
                jw.WriteValue(uid)
                jw.WritePropertyName("uploadId")
                jw.WriteValue(uploadId)
                jw.WriteEnd()

            End Using
            data = Encoding.UTF8.GetBytes(sb.ToString)
            Dim finishUploadUrl As Uri = New Uri(My.Settings.FourDMapperApi & "/v1/finishUpload")
            ' finishUpload uses the uploadId of the PUT that succeeded. The response is stored but
            ' not checked.
            response = post(finishUploadUrl, data, "application/json", "POST")


            ' For example, uploadId abc and file P060075.JPG give
            ' FourDMapperCdn/<uid>/abc/P060075.JPG. This URL is what the photo scene receives in
            ' place of the file bytes.
            Dim dwnld_url = My.Settings.FourDMapperCdn & "/" + uid + "/" + uploadId + "/" + filename
            upload_to_autodesk(dwnld_url, img_count)

        End If


    End Sub
    '  Autodesk Token
    Sub autodesk_auth()
        Dim tk As String
        Dim url As New Uri(My.Settings.AutodeskApi & "/authentication/v1/authenticate")
        Dim postdata As String = "client_id=YOUR_CLIENT_ID&client_secret=YOUR_CLIENT_SECRET&grant_type=client_credentials&scope=data:read data:write"
        Dim data As Byte() = Encoding.UTF8.GetBytes(postdata)
        Dim request As WebRequest = WebRequest.Create(url)
        request.ContentType = "application/x-www-form-urlencoded"
        request.Method = "POST"
        request.ContentLength = data.Length

        Dim reqStream = request.GetRequestStream()
        reqStream.Write(data, 0, data.Length)
        reqStream.Close()
        Try

            Using stream = request.GetResponse().GetResponseStream()
                Dim reader As StreamReader = New StreamReader(stream)
                Dim responseText = reader.ReadToEnd()
                reader.Close()
                stream.Close()

                Dim jsonResponse = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseText)
                ' Only access_token is kept; token_type is read but not used.
                tk = jsonResponse("access_token")
                Dim tt = jsonResponse("token_type")
                autodesk_token = tk
            End Using
        Catch
            MessageBox.Show("Connection Interrupted!")
        End Try

    End Sub
    ' Autodesk Scene Create
    Sub autodesk_create_scene()

        ' In VB, Nothing compares equal to "", so this also stops the method when autodesk_auth
        ' never succeeded.
        If autodesk_token = "" Then
            Exit Sub

        End If

        Dim url As New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/photoscene")
        Dim gpstype = "regular"
        ' The later assignment wins, so every scene is created with gpstype=precise.
        gpstype = "precise"
        ' selected_project is URL encoded; gsd is inserted without URL encoding.
        Dim postdata As String = "scenename=" + Uri.EscapeDataString(selected_project) + "&format=ortho,report&gpstype=" + gpstype + "&metadata_name[0]=orthogsd&metadata_value[0]=" + gsd
        Dim data As Byte() = Encoding.UTF8.GetBytes(postdata)
        Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.PreAuthenticate = True
        request.Headers.Add("Authorization", "Bearer " & autodesk_token)
        request.Accept = "application/json"
        request.ContentType = "application/x-www-form-urlencoded"
        request.Method = "POST"
        request.ContentLength = data.Length

        Using stream = request.GetRequestStream()
            stream.Write(data, 0, data.Length)
            stream.Close()
        End Using
        Try

            Using stream As Stream = request.GetResponse().GetResponseStream()
                Dim reader As StreamReader = New StreamReader(stream)
                Dim responseText = reader.ReadToEnd()
                reader.Close()
                stream.Close()
                Dim jfile = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseText)
                ' Picks the third top-level key by its position, so the response must list its
                ' members in an order where the third one is the object holding photosceneid.
                Dim uuid = jfile(jfile.Keys.ToList()(2))
                scene_id = uuid("photosceneid")

            End Using
        Catch
            MessageBox.Show("Connection Interrupted!")
        End Try
    End Sub
    ''' <summary>
    ''' Sends one image file as multipart form data to the current scene. A non-OK status retries at
    ''' once, up to 11 attempts in total, with no delay between them. After the last failure it
    ''' shows a message and returns.
    ''' </summary>
    Sub upload_to_autodesk_rest(img As String, i As Integer)
        Dim x = 0
' Each retry builds a new client and request, and for indexes divisible by 10 it fetches new
' tokens again.
TryAgain:
        Dim client As New RestSharp.RestClient(My.Settings.AutodeskApi & "/photo-to-3d/v1/file")
        Dim request As New RestSharp.RestRequest
        request.Method = RestSharp.Method.POST
        request.AddParameter("photosceneid", scene_id)
        request.AddParameter("type", "image")

        If i Mod 10 = 0 Then
            autodesk_auth()

            user_auth()
        End If

        request.AddHeader("Authorization", " Bearer " & autodesk_token)
        request.AlwaysMultipartFormData = True
        ' The timeout is 108000000 ms, which is 30 hours, so a slow upload is given a very long
        ' time to finish.
        request.Timeout = 108000000
        Dim filepath As String = img_path + "\" + img
        Dim filekey As String = "file[0]"
        ' The file goes under the key file[0] for every image; the index i is used only for the
        ' token refresh check.
        request.AddFile(filekey, filepath)


        Dim response = client.Execute(request)
        Dim responseText = response.Content
        If response.StatusCode <> System.Net.HttpStatusCode.OK Then
            If x >= 10 Then
                MessageBox.Show("Error uploading image " + img)
                Return
            End If

            x += 1
            GoTo TryAgain

        End If


    End Sub
    ''' <summary>
    ''' Sends marks.xml as a survey file for the current scene, trying the same request up to 11
    ''' times. Any exception, including one from attaching the file, is swallowed without a message.
    ''' </summary>
    Sub upload_gcps_rest()
        Dim client As New RestSharp.RestClient(My.Settings.AutodeskApi & "/photo-to-3d/v1/file")
        Dim request As New RestSharp.RestRequest
        Dim x = 0
        request.Method = RestSharp.Method.POST
        request.AddParameter("photosceneid", scene_id)
        request.AddParameter("type", "survey")

        request.AddHeader("Authorization", " Bearer " & autodesk_token)
        Dim filepath As String = "marks.xml"
        Dim filekey As String = "file[0]"
        Try

            request.AddFile(filekey, filepath)

' Retries send the same request object again, so the parameters and the file are not added a
' second time.
TryGCPUpoad:
            Dim response = client.Execute(request)
            Dim responseText = response.Content
            If response.StatusCode <> System.Net.HttpStatusCode.OK Then
                If x >= 10 Then
                    MessageBox.Show("Error uploading the GCP file!")
                    Return
                End If

                x += 1
                GoTo TryGCPUpoad

            End If

        Catch
        End Try

    End Sub
    ' Upload to Autodesk
    Function upload_to_autodesk(s3_url As String, i As Integer) As String
        Dim x = 0

TryAgain:
        Dim url As New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/file")
        ' The URL is put into the form body without escaping. For example, i = 3 gives
        ' photosceneid=<id>&type=image&file[3]=<url>.
        Dim postdata As String = "photosceneid=" + scene_id + "&type=image" & "&file[" & i.ToString & "]=" & s3_url
        Dim data As Byte() = Encoding.UTF8.GetBytes(postdata)
        Dim request As WebRequest = WebRequest.Create(url)
        request.PreAuthenticate = True
        request.Headers.Add("Authorization", "Bearer " & autodesk_token)
        request.ContentType = "application/x-www-form-urlencoded"
        request.Method = "POST"
        request.ContentLength = data.Length

        Using stream = request.GetRequestStream()
            stream.Write(data, 0, data.Length)
            stream.Close()
        End Using
        ' The count rises after each send. When the tenth attempt fails, x is 10 and the retry
        ' stops.
        x = x + 1
        Try

            Using stream As Stream = request.GetResponse().GetResponseStream()
                Dim reader As StreamReader = New StreamReader(stream)
                Dim responseText = reader.ReadToEnd()
                reader.Close()
                stream.Close()
                Dim jsonResponse = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseText)
                ' Returns the deserialized dictionary's ToString, not the response text.
                Return jsonResponse.ToString

            End Using
        Catch
            If x < 10 Then
                Threading.Thread.Sleep(2000)
                GoTo TryAgain
            Else
                MessageBox.Show("Error! Please try again!")
                Return ""
            End If

        End Try

    End Function
    ''' <summary>
    ''' Stores marks.xml through the FourDMapperApi and then registers its CDN URL with the scene as
    ''' a survey file. Only the final registration step catches exceptions; errors in createUpload
    ''' or the PUT reach the caller.
    ''' </summary>
    Sub upload_GCPS()
        ' authurl is built but never used here.
        Dim authurl As New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/")
        Dim sb = New StringBuilder()
        Dim jw As JsonWriter = New JsonTextWriter(New StringWriter(sb))
        System.Net.ServicePointManager.DefaultConnectionLimit = 400
        Using (jw)
            jw.Formatting = Formatting.Indented

            jw.WriteStartObject()
            jw.WritePropertyName("userId")
            jw.WriteValue(uid)
            jw.WritePropertyName("name")
            jw.WriteValue("marks.xml")
            jw.WritePropertyName("contentType")
            jw.WriteValue("photo-dzi")
            jw.WriteEnd()

        End Using
        Dim data As Byte() = Encoding.UTF8.GetBytes(sb.ToString())
        Dim createUploadUrl As Uri = New Uri(My.Settings.FourDMapperApi & "/v1/createUpload")
        Dim jsonResponse = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(post(createUploadUrl, data, "application/json", "POST"))
        Dim uploadId = jsonResponse("uploadId")
        Dim uploadUrl = jsonResponse("uploadUrl")
        ' The file name is added later, when the registration form is built, giving
        ' FourDMapperCdn/<uid>/<uploadId>/marks.xml.
        Dim dwnld_url = My.Settings.FourDMapperCdn & "/" + uid.ToString + "/" + uploadId.ToString

        Dim request = DirectCast(WebRequest.Create(uploadUrl), HttpWebRequest)
        request.Method = "PUT"
        request.ContentType = "application/octet-stream"


        UploadProgressBar.BeginInvoke(New u(Sub()
                                                UploadProgressBar.Visible = True

                                            End Sub))
        request.KeepAlive = True
        ' 50000 ms is 50 seconds, much shorter than the image upload's ten minutes.
        request.Timeout = 50000

        Using stream As Stream = request.GetRequestStream()
            Using input As New FileStream("marks.xml", FileMode.Open, FileAccess.Read)
                Dim buffer As Byte() = New Byte(2048) {}
                Dim bytesRead As Integer = input.Read(buffer, 0, buffer.Length)
                While bytesRead > 0
                    stream.Write(buffer, 0, bytesRead)


                    bytesRead = input.Read(buffer, 0, buffer.Length)
                    System.Windows.Forms.Application.DoEvents()
                End While

                System.Windows.Forms.Application.DoEvents()
            End Using
        End Using
        ' Response

        Dim resp = DirectCast(request.GetResponse(), HttpWebResponse)
        ' A non-OK status makes GetResponse throw, so reaching this line means the PUT succeeded.
        ' The file is registered only after that.
        resp.Close()

        Dim request1 As WebRequest

        Dim url = New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/file")
        ' Always uses key file[0] and type survey, tying the control file to the current scene_id.
        Dim postdata As String = "photosceneid=" + scene_id + "&type=survey" & "&file[0]=" & dwnld_url + "/marks.xml"
        Dim data1 As Byte() = Encoding.UTF8.GetBytes(postdata)
        request1 = WebRequest.Create(url)
        request1.PreAuthenticate = True
        request1.Headers.Add("Authorization", "Bearer " & autodesk_token)
        request1.ContentType = "application/x-www-form-urlencoded"
        request1.Method = "POST"
        request1.ContentLength = data1.Length

        Using stream1 = request1.GetRequestStream()
            stream1.Write(data1, 0, data1.Length)
            stream1.Close()
        End Using
        ' The registration response is parsed but not used, and every failure here is ignored.
        Try

            Using stream2 As Stream = request1.GetResponse().GetResponseStream()
                Dim reader As StreamReader = New StreamReader(stream2)
                Dim responseText = reader.ReadToEnd()
                reader.Close()
                stream2.Close()
                Dim jsonResponse1 = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseText)

            End Using
        Catch
        End Try


    End Sub

End Class
