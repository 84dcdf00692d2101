' Talks to a REST processing service: it looks up or creates a named project, uploads a file in
' chunks to a new dataset, starts an RTK job and downloads a job output to a local position file.
' Each URL is built from the shared server field, and the token field is sent as a Bearer header
' or, for the download, as an access_token query value. The project lookup also stores the matched
' or created id in folderID, and runJob reads the account before it ensures the project exists.
' The rest loads processed camera coordinates into the form's grids and map, starts and replaces
' an external console process, runs the licence and trial checks, and compares dotted version
' strings.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports System.Math

Imports System.Text
Imports System.Management
Imports RestSharp

Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Net.Cache
Imports System.Net.Http
Imports System.Threading
Imports PhotoPPK.Base_station_frm
Imports Microsoft.VisualBasic.Logging
Imports NLog
Imports Logger = NLog.Logger
Imports LogManager = NLog.LogManager

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

#Region "Methods"

    'create_project
    Private Function create_project(pname)
        ' Looks for an existing project whose name matches pname, ignoring case, before creating
        ' one, so repeated runs reuse the same project. On a match or a successful POST it returns
        ' the two-element array {"True", id} and stores the id in folderID. A non-OK create
        ' returns False, and any exception is swallowed, so the function then returns Nothing.
        Try
            Dim Client As New RestClient(server + "/api/Project")

            Dim projectlistproject As Object = getJsonAPI(server + "/api/Project")
            projectlistproject("payload").Count()

            For i As Object = 0 To projectlistproject("payload").Count - 1
                Dim compname As String = projectlistproject("payload")(i)("name")
                If pname.ToLower = compname.ToLower() Then
                    Dim id As String = projectlistproject("payload")(i)("id")
                    folderID = id
                    create_project = {"True", id}
                    Exit Function
                End If
            Next

            Dim request As New RestRequest(Method.POST)

            Dim deserial As New JavaScriptSerializer()
            Dim p As Object = New With {.name = pname}
            Dim json As String = deserial.Serialize(p)

            request.AddHeader("Authorization", " Bearer " + token)
            request.AddHeader("Content-Type", "text/plain")
            request.AddHeader("Content-Type", "application/json")

            ' The JSON body is {"name": pname}, produced by serializing the anonymous object
            ' above.
            request.AddParameter("application/json,text/plain", json, ParameterType.RequestBody)

            Dim response As IRestResponse = Client.Execute(request)

            ' Only a 200 response counts as created, and the new id is read from payload.id of the
            ' response.
            If response.StatusCode = HttpStatusCode.OK Then
                Dim result = JsonConvert.DeserializeObject(response.Content)

                Dim id As String = result("payload")("id")
                folderID = id
                create_project = {"True", id}
            Else
                create_project = False
            End If

        Catch ex As Exception

        End Try
    End Function

    'run job
    Public Function runJob(jobID As String)
        ' The id of the first account from getAccount becomes part of the job URL, so the account
        ' lookup must succeed before the job can be addressed.
        Dim account As String = getAccount()(0)
        Dim Client As New RestClient(server + "/app/Account/" + account + "/api/Job/process/" + jobID + "/rtk")

        Dim request As New RestRequest(Method.POST)
        Dim deserial As New JavaScriptSerializer()

        request.AddHeader("Authorization", " Bearer " + token)
        request.AddHeader("Content-Type", "application/json")

        Dim p As Object
        ' The project name comes from the aircraft log path: quotes are stripped, the folder and
        ' extension are dropped, then spaces are removed. A text of "D:\data\My Flight 01.bin"
        ' gives "MyFlight01".
        Dim proj As String = IO.Path.GetFileNameWithoutExtension(AircraftLog.Text.Replace("""", "").Replace("""", "")).Trim
        proj = proj.Replace(" ", "")
        ' Ensures a project with that name exists on the service and also updates folderID. This
        ' method goes on to start the job whatever that call returns.
        create_project(proj)
        Dim CR As String = ""
        ' The datum sent with the job depends on isUS: NAD83(2011) when it is set, ITRF2014
        ' otherwise.
        If isUS = True Then
            CR = "NAD83(2011)"
        Else
            CR = "ITRF2014"
        End If
        ' The job always processes the file named rtk.obs with the GNSS_UAV profile, and the
        ' anonymous object is serialized as the JSON body.
        p = New With {.fileName = "rtk.obs", .projectName = proj, .profile = "GNSS_UAV", .Datum = CR, .desktop = "true"}

        Dim json As String = deserial.Serialize(p)
        request.AddHeader("cache-control", "no-cache")
        request.AddParameter("application/json", json, ParameterType.RequestBody)

        Dim response As IRestResponse = Client.Execute(request)

        ' Only a 200 response gives True and any other status gives False. Network exceptions are
        ' not caught in this method.
        If response.StatusCode = HttpStatusCode.OK Then
            runJob = True
        Else
            runJob = False
        End If
    End Function

    'get base station result
    Public Function getJobResult(ByVal batchID As String, fd As Integer)

        ' Lists the outputs of a job batch and downloads the one at position fd as PPK_Out.pos
        ' under the _processing folder of folder_path, replacing any earlier file.
        Dim Client As New RestClient(server + "/api/JobBatch/" + batchID + ".outputs")

        Dim request As New RestRequest(Method.GET)

        Dim Serialize As New JavaScriptSerializer()


        request.AddHeader("Authorization", " Bearer " + token)

        Dim response As IRestResponse = Client.Execute(request)

        Dim JResponse As String = response.Content

        If response.StatusCode = HttpStatusCode.OK Then
            Dim result As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(JResponse)
            ' fd is a zero-based index into the payload array, so it must be less than the number
            ' of outputs or this lookup throws.
            Dim ds As String = result("payload")(fd)("id")

            ' The token goes in the query string because DownloadFile sends a plain request with
            ' no Authorization header. The result is DownloadFile's string "True" or "False".
            getJobResult = DownloadFile(server + "/api/Dataset/" + ds + "/data?access_token=" + token, Path.Combine(folder_path, "_processing", "PPK_Out.pos"))
        Else
            ' A non-OK listing returns False without trying a download.
            getJobResult = False
        End If

    End Function

    ''' <summary>
    ''' Streams the response body to storePath in reads of up to 4096 bytes until Read returns zero,
    ''' creating or truncating the file first. It returns "True" on success and "False" on any
    ''' exception, which includes the error statuses that GetResponse raises. The Finally block
    ''' closes the response and its stream on both paths.
    ''' </summary>
    Public Function DownloadFile(ByVal httpPath As String, ByVal storePath As String) As String
        Dim Length As Double
        Dim totalreadbytes As Integer = 0
        Dim responseStream As IO.Stream = Nothing

        Dim fileRequest As HttpWebRequest
        Dim fileResponse As HttpWebResponse = Nothing
        Try
            fileRequest = CType(WebRequest.Create(httpPath), HttpWebRequest)
            fileResponse = CType(fileRequest.GetResponse, HttpWebResponse)

            Length = fileResponse.ContentLength
            Using outputFile As IO.FileStream = New IO.FileStream(storePath, IO.FileMode.Create)

            responseStream = fileResponse.GetResponseStream
            Dim readbytes(4095) As Byte
            Dim read As Integer = responseStream.Read(readbytes, 0, 4096)

            While read <> 0
                totalreadbytes += read
                outputFile.Write(readbytes, 0, read)
                read = responseStream.Read(readbytes, 0, 4096)
            End While
            responseStream.Close()
            outputFile.Close()
            End Using
            Return True
        Catch ex As Exception
            Return False
        Finally
            If responseStream IsNot Nothing Then responseStream.Close()
            If fileResponse IsNot Nothing Then fileResponse.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns a two-element array holding the first account's id and adhocCredit from payload, or
    ''' an empty string when the status is not OK. Callers that index into the result expect the
    ''' array form.
    ''' </summary>
    Public Function getAccount()
        Dim Client As New RestClient(server + "/api/Account")

        Dim request As New RestRequest(Method.GET)

        request.AddHeader("Authorization", " Bearer " + token)

        Dim response As IRestResponse = Client.Execute(request)

        Dim JResponse As String = response.Content
        If response.StatusCode = HttpStatusCode.OK Then
            Dim jcontent As Object = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(JResponse)("payload")

            Dim acID As String = jcontent(0)("id")
            Dim acCR As String = jcontent(0)("adhocCredit")
            getAccount = {acID, acCR}
        Else
            getAccount = ""
        End If

    End Function

    ''' <summary>
    ''' Works in two steps. It POSTs {"name": dataSetname} to create a dataset and reads its id from
    ''' payload.id, then sends the file at dpath to that dataset in chunks of up to 5242880 bytes (5
    ''' × 1024 × 1024). It returns {"True", id} once every chunk has been accepted, or {"False",
    ''' "0"} if any request, read or parse throws.
    ''' </summary>
    Public Function UploadFile(dpath As String, dataSetname As String)
        ' The process-wide connection limit is raised before any request, so the default per-host
        ' connection limit does not hold these requests back.
        ServicePointManager.DefaultConnectionLimit = 100000

        Dim state As Boolean = False

        Try

            Dim totalsize As String
            Dim seq As Integer
            ' Lets the form handle pending window messages while this method blocks on network
            ' calls.
            Application.DoEvents()

            Dim deserial As New JavaScriptSerializer()

            Dim p As Object = New With {.name = dataSetname}

            Dim json As String = deserial.Serialize(p)

            Dim dreq As HttpWebRequest = DirectCast(WebRequest.Create(server + "/api/Dataset"), HttpWebRequest)
            dreq.ContentType = "application/json"
            dreq.Method = "POST"
            dreq.Headers.Add("Authorization", " Bearer " + token)
            ' The dataset creation and every chunk request use no-cache, no-store, so no cache can
            ' answer these POSTs.
            Dim noCachePolicy As New HttpRequestCachePolicy(HttpRequestCacheLevel.NoCacheNoStore)
            dreq.CachePolicy = noCachePolicy

            Using requestWriter As New StreamWriter(dreq.GetRequestStream())
                requestWriter.Write(json)
                requestWriter.Flush()
                requestWriter.Close()
            End Using

            Dim httpResponse As HttpWebResponse = DirectCast(dreq.GetResponse(), HttpWebResponse)
            Dim dID As String

            Using responseReader As New StreamReader(httpResponse.GetResponseStream())
                dID = JsonConvert.DeserializeObject(responseReader.ReadToEnd())("payload")("id").ToString
            End Using

            totalsize = New FileInfo(dpath).Length.ToString
            Dim contentType As String = System.Web.MimeMapping.GetMimeMapping(dpath)
            seq = 0
            Dim lastt As String = "false"
            ' One reusable buffer serves every read. Each read fills at most the whole buffer, and
            ' rcount tells how much of it is valid.
            Dim b(5242880 - 1) As Byte
            Using fs As FileStream = New FileStream(dpath, FileMode.Open)

                Dim offset As Integer

                Dim rcount As Integer = fs.Read(b, 0, 5242880)
                offset = 0

                ' Each pass sends one chunk with these values: seq (a 0-based chunk count), offset
                ' (bytes already sent), length (the whole file size), chunk (the bytes in this
                ' request) and last. For a 12582912-byte file the chunks are 5242880, 5242880 and
                ' 2097152 bytes at offsets 0, 5242880 and 10485760, and only the third carries
                ' last=true.
                While rcount <> 0
                    ' The status text is changed through Invoke, so the change runs on the
                    ' control's own thread.
                    status.Invoke(Sub() status.Text = "Uploading")

                    ' A file that fits in one read is marked last on its first and only chunk.
                    If (rcount = totalsize) Then
                        lastt = "true"
                    End If
                    Dim httpRequest As WebRequest = WebRequest.Create(server + "/api/Dataset/" + dID + ".chunked/data?seq=" + seq.ToString + "&offset=" + offset.ToString + "&length=" + totalsize.ToString + "&chunk=" + rcount.ToString + "&last=" + lastt)
                    httpRequest.Method = "POST"
                    ' Timeout is in milliseconds, so each chunk request may take about 2000
                    ' seconds.
                    httpRequest.Timeout = 2000000
                    httpRequest.Headers.Add("Authorization", " Bearer " + token)

                    httpRequest.ContentType = contentType
                    httpRequest.ContentLength = rcount


                    httpRequest.CachePolicy = noCachePolicy
                    ' Only the first rcount bytes of the buffer are sent, because after a short
                    ' final read the rest of the buffer still holds data from the previous chunk.
                    httpRequest.GetRequestStream().Write(b.Take(rcount).ToArray, 0, rcount)
                    ' GetResponse throws on an error status, which ends the upload through the
                    ' outer Catch with the False result.
                    Dim hResponse As HttpWebResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
                    Dim statusdesp As String = hResponse.StatusDescription
                    Dim chunkStream As System.IO.Stream

                    chunkStream = hResponse.GetResponseStream()

                    chunkStream.Flush()
                    seq = seq + 1
                    offset = offset + rcount

                    chunkStream.Close()
                    ' The next read happens before the last flag is decided, so the flag always
                    ' describes the chunk about to be sent.
                    rcount = fs.Read(b, 0, 5242880)

                    ' Reaching the file length means the next request carries the final chunk.
                    If offset + rcount >= CLng(totalsize) Then
                        lastt = "true"
                    End If
                    Application.DoEvents()

                End While
                state = True
            End Using

            If state = True Then
                UploadFile = {"True", dID}
            Else
                UploadFile = {"False", "0"}
            End If
        Catch ex As Exception
            UploadFile = {"False", "0"}
        End Try
    End Function

    ''' <summary>
    ''' Fills two tables from the processed coordinates. One is a six-column numeric table bound to
    ''' the sort grid of geotg_form, and the other is extractedForwardCameraCoordinates, bound to
    ''' DataGridView1 with a running row number that starts at 1. It then works out trigger
    ''' intervals, plots coloured map markers, stores the first point in rover_cords, updates the
    ''' status controls and decides on the quality warning. Any exception is logged and the import
    ''' buttons are enabled again.
    ''' </summary>
    Private Sub extract_cameras(ByVal cameraCoordinatesData As List(Of CameraCoordinateData))
        extractedForwardCameraCoordinates.Clear()

        Dim cordinatearrf As New ArrayList
        Dim cordinatearrt As New ArrayList
        ShutterDelay.Text = "1"

        ' Check if we are guessing locations
        Try
            ' The columns hold, in order, GPS time, latitude, longitude, ellipsoid height,
            ' accuracy and standard deviation.
            Dim camerasTable As New DataTable
            camerasTable.Columns.Add("C1", GetType(Double))
            camerasTable.Columns.Add("C2", GetType(Double))
            camerasTable.Columns.Add("C3", GetType(Double))
            camerasTable.Columns.Add("C4", GetType(Double))
            camerasTable.Columns.Add("C5", GetType(Double))
            camerasTable.Columns.Add("C6", GetType(Double))

            ' Try removing datasource
            geotg_form.SortGridView.DataSource = Nothing

            ' Clear out the extracted camera data
            extractedForwardCameraCoordinates.Clear()

            ' iterate over every line of the base file
            Dim i As Integer = 1
            If cameraCoordinatesData IsNot Nothing Then
                For Each coordinateData As CameraCoordinateData In cameraCoordinatesData

                    ' add to sort table
                    camerasTable.Rows.Add(coordinateData.GpsTimeInSeconds, coordinateData.Latitude, coordinateData.Longitude, coordinateData.EllipsoidHeightMeters, coordinateData.AccuracyMeters, coordinateData.StandardDeviation)

                    ' save the camera data
                    Dim row As Object() = New Object() {i, coordinateData.Latitude, coordinateData.Longitude, coordinateData.EllipsoidHeightMeters, coordinateData.AccuracyMeters, coordinateData.StandardDeviation, coordinateData.TriggerInterval, coordinateData.LocalTriggerTime}
                    ' The row order is row number, latitude, longitude, height, accuracy, standard
                    ' deviation, trigger interval and local trigger time. The grid cell indexes
                    ' used below (1 latitude, 2 longitude, 3 height, 4 accuracy, 6 interval)
                    ' assume this order.
                    extractedForwardCameraCoordinates.Rows.Add(row)

                    ' increase the counter
                    i += 1
                Next

            End If
            geotg_form.SortGridView.DataSource = camerasTable
            geotg_form.SortGridView.Update()

            DataGridView1.DataSource = extractedForwardCameraCoordinates
            DataGridView1.Update()
            DataGridView1.Columns(6).Width = 125


            ' rover_cords is rebuilt on every call as the longitude, latitude and altitude of the
            ' first row, or as three zeros when there are no rows.
            rover_cords.Clear()
            If DataGridView1.RowCount <> 0 Then
                rover_cords.Add(DataGridView1(2, 0).Value) 'lon
                rover_cords.Add(DataGridView1(1, 0).Value) 'lat
                rover_cords.Add(DataGridView1(3, 0).Value) 'alt

                ' The first row has no earlier event, so its interval is 0.
                DataGridView1.Rows(0).Cells(6).Value = 0

                Dim listofcoordinates As New List(Of MapControl.MapPoint)
                Dim m As Integer = 0
                Dim trInt As Double
                Dim pointColor As System.Drawing.Color
                Dim epoch
                For j As Integer = 0 To DataGridView1.RowCount - 1

                    'Check Delay interval
                    If j < DataGridView1.RowCount - 1 Then
                        epoch = eventEpochs(j)

                        ' Row j+1 gets the time from event j to event j+1, rounded to 3 decimals
                        ' with midpoints away from zero; epochs 100.2 and 101.4567 give 1.257.
                        ' This relies on eventEpochs holding one entry per grid row, in the same
                        ' order.
                        trInt = eventEpochs(j + 1) - epoch

                        trInt = Math.Round(trInt, 3, MidpointRounding.AwayFromZero)

                        DataGridView1.Rows((j + 1)).Cells(6).Value = trInt
                    End If

                    'add map coordinate

                    If DataGridView1(2, j).Value <> 0 Then

                        ' The marker colour comes from the accuracy in column 4, and each tighter
                        ' threshold overrides the one before: above 0.5 red, up to 0.5 orange, up
                        ' to 0.15 bright green, up to 0.03 green. An accuracy of 0.1 therefore
                        ' ends as bright green.
                        pointColor = System.Drawing.Color.Red

                        If DataGridView1(4, j).Value <= 0.5 Then

                            pointColor = System.Drawing.Color.Orange
                        End If

                        If DataGridView1(4, j).Value <= 0.15 Then
                            pointColor = System.Drawing.Color.FromArgb(0, 204, 0)
                        End If

                        If DataGridView1(4, j).Value <= 0.03 Then
                            pointColor = System.Drawing.Color.Green
                        End If
                        ' Only rows with a non-zero longitude reach this point, so only they are
                        ' plotted, and each marker carries its event epoch.
                        listofcoordinates.Add(New MapControl.MapPoint(CType(DataGridView1(1, j).Value, Double), CType(DataGridView1(2, j).Value, Double), CType(DataGridView1(3, j).Value, Double), pointColor, eventEpochs(j)))
                        m += 1


                    End If

                Next
                ' All markers are added in one call, and then the view is fitted to them.
                VisualMapControl.AddMarkers(listofcoordinates)
                VisualMapControl.ZoomToFitPoints()
            Else
                ' With no rows, zeros keep rover_cords at three entries, the base import controls
                ' are enabled, the image folder button is disabled, and the rest of the method is
                ' skipped, including the quality check.
                rover_cords.Add(0) 'lon
                rover_cords.Add(0) 'lat
                rover_cords.Add(0) 'alt
                ImportBaseButton.Enabled = True
                Base_station_frm.OpenBase.Enabled = True
                OpenImageFolderButton.Enabled = False
                Exit Sub
            End If

            events_label.Text = DataGridView1.RowCount.ToString
            ProcessingPictureBox.Visible = False
            OpenImageFolderButton.Enabled = True
            ImportBaseButton.Enabled = True
            Base_station_frm.OpenBase.Enabled = True
            PopulateQualityStatResults()

            'check if more that 20% bad quality points, then show TroubleshootResultsLinkLabel
            Dim badQualityCount As Integer = 0
            ' Counts rows whose accuracy parses as a number above 0.15, leaving out the final row,
            ' but divides by the full row count. With 10 rows and 3 such rows among the first 9,
            ' the result is 30 percent and the troubleshooting link is shown. This method only
            ' shows the link and does not hide it.
            For l As Integer = 0 To DataGridView1.RowCount - 2 'skipping last row
                Dim accuracy As Decimal = 0
                If Decimal.TryParse(DataGridView1.Rows(l).Cells(4).Value, accuracy) AndAlso Convert.ToDouble(accuracy) > 0.15 Then
                    badQualityCount = badQualityCount + 1
                End If
            Next
            Dim percents As Double = (badQualityCount / DataGridView1.RowCount) * 100
            If percents > 20 Then
                TroubleshootResultsLinkLabel.Visible = True
            End If
        Catch ex As Exception
            ' On failure the grids and map may already be partly filled; only the busy indicator
            ' and the import buttons are reset.
            Logging.Logger.Error(ex, "An error occurred extracting cameras")
            ProcessingPictureBox.Visible = False
            ImportBaseButton.Enabled = True
            Base_station_frm.OpenBase.Enabled = True
        End Try
    End Sub


    ''' <summary>
    ''' Runs fname with args as a hidden child process. Its output and error lines arrive
    ''' asynchronously at Async_Data_Received, and its end is reported to ProcessExited. cmd tracks
    ''' one process at a time: a previous one that is still running is killed, and its handlers are
    ''' removed before disposal so its late events do not reach the form.
    ''' </summary>
    Private Sub runcmd(fname As String, args As String)

        If cmd IsNot Nothing AndAlso cmd.HasExited = False Then
            Try
                cmd.Kill()
            Catch ex As Exception
                'Ignore
            End Try
        End If
        If cmd IsNot Nothing Then
            RemoveHandler cmd.ErrorDataReceived, AddressOf Async_Data_Received
            RemoveHandler cmd.OutputDataReceived, AddressOf Async_Data_Received
            RemoveHandler cmd.Exited, AddressOf ProcessExited
            cmd.Dispose()
        End If

        Dim inf As New ProcessStartInfo()

        inf.FileName = fname
        inf.Arguments = args

        ' Console programs write in the OEM code page, so both redirected streams are decoded with
        ' the OEM code page of the current UI culture.
        Dim oemEncoding As Encoding = Encoding.GetEncoding(CultureInfo.CurrentUICulture.TextInfo.OEMCodePage)
        inf.UseShellExecute = False
        inf.RedirectStandardError = True
        inf.RedirectStandardOutput = True
        inf.RedirectStandardInput = True
        inf.CreateNoWindow = True
        inf.StandardOutputEncoding = oemEncoding
        inf.StandardErrorEncoding = oemEncoding

        ' EnableRaisingEvents must be set, or the Exited event never fires.
        cmd = New Process() With {
            .StartInfo = inf,
            .EnableRaisingEvents = True
        }
        AddHandler cmd.ErrorDataReceived, AddressOf Async_Data_Received
        AddHandler cmd.OutputDataReceived, AddressOf Async_Data_Received

        AddHandler cmd.Exited, AddressOf ProcessExited

        cmd.Start()
        ' Asynchronous line reading can only begin after Start. Both streams are read so that
        ' neither pipe fills up and blocks the child.
        cmd.BeginOutputReadLine()
        cmd.BeginErrorReadLine()


        Exit Sub
    End Sub

    ''' <summary>
    ''' Decides whether the application may continue, returning True to go on and False to stop. It
    ''' first handles a deactivated licence, then records this run in tr.dat, then applies either
    ''' the trial limits or validation of the paid licence, showing the matching dialog along the
    ''' way.
    ''' </summary>
    Private Function CheckLicence() As Boolean
        Dim service As New LicenceService()

        ' Check if the software is deactivated on another device or using CDK
        Try
            ' Errors while checking for deactivation are logged, and the check falls through to
            ' the trial and licence logic.
            If service.IsDeactivated() Then
                ' Get the archived licence info
                Dim currentLicence As Licence = service.GetArchivedLicenceInfo()

                ' Show the deactivation form
                Dim deactivationDialog As DeactivationForm = New DeactivationForm
                deactivationDialog.ShowDialog()

                ' Success is read from the shared Activation form's state after the deactivation
                ' dialog closes.
                If Activation.WasActivationSuccessful Then
                    ' Set the new licence information
                    currentLicence = service.GetLicenceInfo()
                    If currentLicence IsNot Nothing Then
                        SetLicenceInfo(currentLicence, -1)
                    End If
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Logging.Logger.Error(ex, "An error occurred checking if software is deactivated")
        End Try

        ' Update usage stats
        Dim windowsEpoch As New DateTime(1980, 1, 6, 0, 0, 0)
        ' Each call appends the seconds elapsed since the fixed epoch as one line of tr.dat, and
        ' the trial later uses the number of lines as its usage count.
        Dim trlastseenkey As Double = (DateTime.UtcNow - windowsEpoch).TotalSeconds

        Try
            IO.File.AppendAllText(Application.StartupPath & "\tr.dat", trlastseenkey.ToString & Environment.NewLine)
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to update usage stats")
        End Try

        ' Check if software is in trial
        trial = service.IsTrial()
        If trial Then
            ' Licence is trial
            maxTrialDays = 14
            maxTrialUsage = 350

            ' Any exception in this block is swallowed, and execution then reaches the final
            ' Return True.
            Try

                ' Trial licence
                ' Get the correct number of days remaining
                Dim daysRemaining As Integer = 0

                ' Read in a date of first usage
                Dim firstRunDateTime As DateTime = TimeChecker.CheckTimeTamper()

                ' Check if trial has expired
                If DateTime.UtcNow.Subtract(firstRunDateTime) >= TimeSpan.FromDays(maxTrialDays) Then
                    ' After expiry, a successful activation returns True and Cancel returns False.
                    ' OK without activation restarts the count from a fresh read of the first-run
                    ' time.
                    Dim activationResult As DialogResult = TrialExpired.ShowDialog()

                    ' Reset trial
                    If Activation.WasActivationSuccessful Then
                        ' Set the new licence information
                        Dim currentLicence As Licence = service.GetLicenceInfo()
                        If currentLicence IsNot Nothing Then
                            SetLicenceInfo(currentLicence, -1)
                        End If
                        Return True
                    Else
                        ' Check if activation is cancelled, then exit the app
                        If activationResult = DialogResult.Cancel Then
                            Return False
                        ElseIf activationResult = DialogResult.OK Then
                            ' Else start trial from the beginning
                            firstRunDateTime = TimeChecker.CheckTimeTamper()
                        End If
                    End If
                End If

                ' User is still on trial, get the correct number of remaining days
                daysRemaining = maxTrialDays - DateTime.UtcNow.Subtract(firstRunDateTime).Days
                ' Days counts whole elapsed days, so 10 days and 3 hours after the first run
                ' leaves 4 days.
                trialDaysRemaining = daysRemaining
                Try
                    Dim lines = IO.File.ReadAllLines(Application.StartupPath & "\tr.dat")
                    If trial = True Then
                        ' With more than 350 lines in tr.dat the usage limit applies, and only an
                        ' OK result from the dialog lets the run continue.
                        If lines.Count > maxTrialUsage Then
                            If LicenceExpired.ShowDialog() = DialogResult.OK Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Logging.Logger.Error(ex, "Failed to read usage stats")
                End Try

                ' The trial state passes no licence together with the remaining days, while the
                ' licensed paths pass -1.
                SetLicenceInfo(Nothing, daysRemaining)

            Catch ex As Exception
                'Do nothing
            End Try
        Else
            ' Licence is not a trial
            ' Paid licence
            ' Check for an activated licence
            Dim currentLicence As Licence = service.GetLicenceInfo()

            If currentLicence IsNot Nothing Then
                ' User has been activated
                ' Validate the licence
                Dim result As OperationResult(Of LicenceRestrictions()) = service.IsLicenceValid(currentLicence)

                If result.IsSuccess Then
                    ' Licence is valid

                    ' Set the licensed state
                    SetLicenceInfo(currentLicence, -1)

                    Logging.Logger.Info($"Licence Info: Serial Number = {currentLicence.data.serialNumber}")

                    Return True
                Else
                    ' An error carrying "Error Code: ER-" offers a retry. A retry runs the whole
                    ' check again recursively, which appends another line to tr.dat.
                    If result.ErrorMessage.Contains("Error Code: ER-") Then
                        Dim retryResult As DialogResult = MessageBox.Show(result.ErrorMessage, "Error", MessageBoxButtons.RetryCancel)

                        If retryResult = DialogResult.Retry Then
                            Dim isvalid As Boolean = CheckLicence()

                            Return isvalid
                        Else
                            Return False
                        End If
                    ElseIf result.ErrorMessage.Contains("Your licence has expired") Then
                        ' An expired licence continues only if the dialog returns OK.
                        Dim activationCheck As DialogResult = LicenceExpired.ShowDialog()

                        If activationCheck = DialogResult.OK Then
                            Return True
                        End If

                    Else
                        ' Show activation screen
                        Activation.SetErrorMessage(result.ErrorMessage)
                        Activation.ShowDialog()

                        If Activation.WasActivationSuccessful Then
                            ' Set the new licence information
                            currentLicence = service.GetLicenceInfo()
                            If currentLicence IsNot Nothing Then
                                SetLicenceInfo(currentLicence, -1)
                            End If
                        Else
                            ' If activation is not completed, the form is closed and False is
                            ' returned.
                            Close()
                            Return False
                        End If
                    End If
                    Return False
                End If
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Compares dotted numeric versions part by part from the left, returning 1 if v1 is higher, -1
    ''' if it is lower and 0 otherwise; "1.10.0" against "1.9.3" gives 1 because 10 &gt; 9. Parts
    ''' beyond the shorter string are ignored, so "1.2" and "1.2.5" compare equal, and a non-numeric
    ''' part makes Integer.Parse throw.
    ''' </summary>
    Private Function CompareVersions(ByVal v1 As String, ByVal v2 As String) As Integer
        ' Split the version strings by dot (.) and convert each part to an integer
        Dim v1Parts As Integer() = Array.ConvertAll(v1.Split("."c), Function(str) Integer.Parse(str))
        Dim v2Parts As Integer() = Array.ConvertAll(v2.Split("."c), Function(str) Integer.Parse(str))

        ' Compare each part of the version strings
        For i As Integer = 0 To Math.Min(v1Parts.Length, v2Parts.Length) - 1
            If v1Parts(i) > v2Parts(i) Then
                Return 1
            ElseIf v1Parts(i) < v2Parts(i) Then
                Return -1
            End If
        Next

        ' All compared parts are equal
        Return 0
    End Function


#End Region

End Class
