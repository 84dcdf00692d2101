' Lists nearby GNSS base stations from a correction service, ranks them by distance from the
' rover, and downloads a station's data file; it also handles account sign-in, local RINEX
' conversion and baseline-distance display. The station list comes from getst_list: it posts to
' the service, computes great-circle distances, sorts them in a hidden grid and copies the nearest
' rows into the visible grid. Sign-in goes through auth and then getAccount, which store the
' bearer token and credit flag on Form1; processing is enabled only when the credit is at least
' 15. Conversion buttons run bundled command-line tools through RunExternalTool, which blocks
' until the tool exits. Much of the state is shared through Form1 fields such as token, credit,
' rover_cords, cors_dir and base_rinex_files.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Windows.Forms.DataVisualization.Charting
Imports DotSpatial.Projections
Imports Newtonsoft.Json
Imports RestSharp

Partial Public Class Base_station_frm
    Inherits System.Windows.Forms.Form

    Friend WithEvents show_allday_lst As RoundedButton
    Friend WithEvents allday_api As TextBox
    Friend WithEvents download_allday As RoundedButton
    Friend WithEvents Allday_gridview As DataGridView
    Friend WithEvents SortGridView As DataGridView
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents creditLbl As Label
    ''' <summary>
    ''' Secret and cID hold the client credentials that connect_btn_Click passes to auth and can
    ''' save to mrem.dat.
    ''' </summary>
    Friend WithEvents Secret As TextBox
    Friend WithEvents cID As TextBox
    Friend WithEvents lng As DataGridViewTextBoxColumn

    ''' <summary>
    ''' Returns True only when the platform reported no policy errors, so installing it as the
    ''' callback keeps ordinary certificate validation.
    ''' </summary>
    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function


    ''' <summary>
    ''' Returns -1 when the service answers with a non-OK status or anything in the block throws,
    ''' and 0 after the grids are filled; callers test for -1.
    ''' </summary>
    Public Function getst_list(ByVal url As String)
        Dim client As RestClient
        client = New RestClient(url)
        Dim request As New RestRequest(Method.POST)
        request.Timeout = 10000
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("cache-control", "no-cache")
        ' The bearer token is read straight from the text box, so the caller must have filled
        ' allday_api first.
        request.AddHeader("Authorization", "Bearer " & allday_api.Text)
        ' Posts an empty sites array as the JSON body.
        request.AddJsonBody(New With {.sites = {}})

        ' ServicePointManager settings apply to the whole process, so this also forces TLS 1.2 on
        ' every later request, including the account calls below.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)
        Dim st_arraylist As ArrayList = New ArrayList
        Try
            Dim response As IRestResponse = client.Execute(request)
            Dim content As String = response.Content

            If response.StatusCode = HttpStatusCode.OK Then

                Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                ' A JSON array comes back as an object array of dictionaries, indexed late-bound
                ' below; each station becomes a string array of id, lat, lng and height in that
                ' order.
                Dim FinalJson = jss.DeserializeObject(content)

                For a = 0 To FinalJson.length - 1

                    Dim st_informations As String() = {FinalJson(a)("id").ToString, FinalJson(a)("lat").ToString, FinalJson(a)("lng").ToString, FinalJson(a)("height").ToString}
                    st_arraylist.Add(st_informations)
                Next

            Else
                Return -1
            End If

            Dim rover_lat, rover_long As Double
            ' Rover position falls back to the Form1 drone coordinates when rover_cords is missing
            ' or either component is exactly zero; rover_cords keeps longitude at index 0 and
            ' latitude at index 1.
            If Form1.rover_cords IsNot Nothing AndAlso Form1.rover_cords(0) <> 0 AndAlso Form1.rover_cords(1) <> 0 Then
                ' Degrees become radians by multiplying by 3.1415 and dividing by 180.
                rover_lat = (Form1.rover_cords(1) * 3.1415) / 180
                rover_long = (Form1.rover_cords(0) * 3.1415) / 180
            Else
                rover_lat = (Form1.djI_lat * 3.1415) / 180
                rover_long = (Form1.dji_long * 3.1415) / 180
            End If
            ' C1 to C5 hold name, latitude, longitude, height and distance in km; column index 4
            ' is the sort key used below.
            Dim st_dt As DataTable = New DataTable
            st_dt.Columns.Add("C1", GetType(String))
            st_dt.Columns.Add("C2", GetType(Double))
            st_dt.Columns.Add("C3", GetType(Double))
            st_dt.Columns.Add("C4", GetType(Double))
            st_dt.Columns.Add("C5", GetType(Double))

            ' The visible grid is emptied here, so a failure later in the loop can leave it empty
            ' rather than showing the previous list.
            If Allday_gridview.Rows.Count <> 0 Then Allday_gridview.Rows.Clear()

            For st As Integer = 0 To st_arraylist.Count - 1

                Dim st_lat, st_long As Double
                ' A latitude that fails to parse ends the loop, so that station and every station
                ' after it are left out, while rows already added stay.
                Try : st_lat = Double.Parse(st_arraylist.Item(st)(1)) : Catch ex As Exception : Exit For : End Try

                st_lat = (st_lat * 3.1415) / 180
                st_long = (Double.Parse(st_arraylist.Item(st)(2)) * 3.1415) / 180
                ' Spherical law of cosines with a 6371000 m radius, divided by 1000 to give km.
                ' Example: stations one degree of latitude apart on the same meridian give
                ' 3.1415/180 ≈ 0.017453 rad, times 6371 ≈ 111.19 km.
                Dim d = (Math.Acos(Math.Sin(st_lat) * Math.Sin(rover_lat) + Math.Cos(st_lat) * Math.Cos(rover_lat) * Math.Cos(st_long - rover_long))) * 6371000 / 1000
                d = Math.Round(d, 2, MidpointRounding.AwayFromZero)
                Dim st_name As String = st_arraylist.Item(st)(0)
                Dim st_lati As String = st_arraylist.Item(st)(1)
                Dim st_longi As String = st_arraylist.Item(st)(2)
                Dim st_height As String = st_arraylist.Item(st)(3)
                st_dt.Rows.Add(st_name, st_lati, st_longi, st_height, d)

            Next

            ' The DataTable is bound to the hidden SortGridView so the grid's own sort orders the
            ' rows by distance before they are copied.
            SortGridView.DataSource = st_dt

            SortGridView.Sort(SortGridView.Columns(4), System.ComponentModel.ListSortDirection.Ascending)

            SortGridView.Update()
            Dim i As Integer = 0

                Do While i < 11 AndAlso i < SortGridView.Rows.Count AndAlso Not SortGridView.Rows(i).IsNewRow
                    ' Copies up to the eleven nearest stations into the visible grid, from index 0
                    ' through 10.
                    Allday_gridview.Rows.Add(New String() {SortGridView(0, i).Value, SortGridView(1, i).Value, SortGridView(2, i).Value, SortGridView(3, i).Value, SortGridView(4, i).Value})

                    i = i + 1
                Loop
                ' Preselects the nearest station so a download can start without the user picking
                ' a row.
                If Allday_gridview.Rows.Count > 0 Then Allday_gridview.Rows(0).Selected = True
            download_allday.Enabled = True

        Catch
            Return -1
        End Try

        Return 0
    End Function


    ''' <summary>
    ''' Saves the response bytes as cors.zip in the _AlldayRTK folder under Form1.cors_dir,
    ''' replacing any earlier file. Returns True or False by status code; exceptions from the
    ''' request or the write reach the caller.
    ''' </summary>
    Public Function DownloadAllDayFile(ByVal url As String, ByVal path As String, ByVal type As String, ByVal site As String, ByVal startTime As String, ByVal endTime As String)
        Dim client As RestClient
        client = New RestClient(url)
        Dim request As New RestRequest(Method.POST)
        request.Timeout = 10000
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("cache-control", "no-cache")
        request.AddHeader("Authorization", "Bearer " & allday_api.Text)
        ' The body asks for one site over the given time window, requesting version v3.03.
        request.AddJsonBody(New With {.type = type, .version = "v3.03", .start_time = startTime, .end_time = endTime, .sites = {site}})

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)



        Dim response As IRestResponse = client.Execute(request)

        If response.StatusCode = HttpStatusCode.OK Then
            File.WriteAllBytes(Form1.cors_dir & "_AlldayRTK\cors.zip", response.RawBytes)
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub download_allday_Click(sender As Object, e As EventArgs) Handles download_allday.Click

        get_alldayfile()

    End Sub


    ''' <summary>
    ''' Button stays disabled while the list is fetched, since getst_list runs synchronously on the
    ''' UI thread.
    ''' </summary>
    Private Sub show_allday_lst_Click(sender As Object, e As EventArgs) Handles show_allday_lst.Click
        Try
            show_allday_lst.Enabled = False
            Dim url As String = My.Settings.AllDayRtkApi & "/List.Sites"

            If Me.getst_list(url) = -1 Then
                ' A 64-character token is treated as the older key format and gets a more specific
                ' message.
                If allday_api.Text.Trim.Length = 64 Then
                    MessageBox.Show("Invalid API token. It looks like you are using a legacy AllDayRTK API Key. Please contact Position Partners and request an API Token to continue using this service.", "Warning")
                Else
                    MessageBox.Show("Invalid API token.", "Warning")
                End If

                show_allday_lst.Enabled = True
                download_allday.Enabled = True
                Exit Sub
            End If

            Dim writer As System.IO.StreamWriter
            ' Writes the token to api.lst in the startup folder only after the list request
            ' succeeded, overwriting the file (append is False).
            writer = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath & "\api.lst", False)

            writer.Write(allday_api.Text)
            writer.Close()
            show_allday_lst.Enabled = True
            download_allday.Enabled = True
            Allday_gridview.Rows(0).Selected = True

        Catch ex As Exception
            show_allday_lst.Enabled = True
            ' Any exception here, from the file write or from selecting the first row, ends up in
            ' this single message.
            MessageBox.Show("Unable to save the API token or show the station list. Please install the program in a path with write permission.", "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Converts a compressed RINEX file by running crx2rnx on it; the tool is started with the
    ''' file's full path, quoted so spaces survive.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        OpenFileDialog1.Filter = "Compressed Rinex Files|*.*d;*.crx"
        Form1.TimeOverlapGraphPanel.Visible = False
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try

                Dim FullPath = OpenFileDialog1.FileName
                Dim fileName = Path.GetFileNameWithoutExtension(OpenFileDialog1.FileName)
                Dim directoryName = Path.GetDirectoryName(Path.GetFullPath(OpenFileDialog1.FileName))

                ' check for the legacy crx to rnx
                If FileHelper.FileExists(directoryName, $"{Regex.Escape(fileName)}\.\d{{2}}d") _
                Or FileHelper.FileExists(directoryName, $"{Regex.Escape(fileName)}\.crx") Then
                    Button1.Text = "Converting..."
                    Button1.Enabled = False
                    ' RunExternalTool waits for the tool to exit, so the success message appears
                    ' only after the process finishes; a missing executable throws and lands in
                    ' the Catch.
                    RunExternalTool("bin\crx2rnx.exe", $"""{FullPath}""")
                    MessageBox.Show("Successfully converted to rinex file", "Success")
                    Button1.Text = "Compressed rinex to rinex"
                    Button1.Enabled = True

                Else

                    MessageBox.Show("This file already converted to rinex")
                    Exit Sub

                End If
            Catch ex As Exception
                MessageBox.Show("Unable to convert this file", "Error")
                Button1.Text = "Compressed rinex to rinex"
                Button1.Enabled = True

            End Try

        End If
    End Sub

    Private Sub ubx2rnx_Click(sender As Object, e As EventArgs) Handles ubx2rnx.Click
        OpenFileDialog1.Filter = "UBX File|*.UBX"
        Form1.TimeOverlapGraphPanel.Visible = False
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try

                Dim FullPath = OpenFileDialog1.FileName
                Dim fileName = Path.GetFileNameWithoutExtension(OpenFileDialog1.FileName)
                Dim directoryName = Path.GetDirectoryName(Path.GetFullPath(OpenFileDialog1.FileName))

                ' Check if the file already converted
                If Not FileHelper.FileExists(directoryName, $"{Regex.Escape(fileName)}\.\d{{2}}o") Then
                    ubx2rnx.Text = "Converting..."
                    ubx2rnx.Enabled = False

                    ' Converts the UBX file with convbin, asking for RINEX version 3.03 output.
                    RunExternalTool("bin\convbin.exe", $"""{FullPath}"" -v 3.03 -r ubx -ol -os -od -oi")


                    Dim folder = New DirectoryInfo(directoryName)
                    Dim files As FileInfo() = folder.GetFiles("*.*")
                    For Each file In files.Select(Function(f) f.FullName).ToArray()
                    Next

                    MessageBox.Show("Successfully converted to rinex file", "Success")
                    ubx2rnx.Text = "UBX to rinex"
                    ubx2rnx.Enabled = True
                Else
                    MessageBox.Show("This file already converted to rinex")
                    Exit Sub
                End If
            Catch ex As Exception
                MessageBox.Show("Unable to convert this file", "Error")
                ubx2rnx.Text = "UBX to rinex"
                ubx2rnx.Enabled = True
            End Try

        End If
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Opens the portal URL from settings with the system's default handler.
        System.Diagnostics.Process.Start(My.Settings.PortalAppUrl)
    End Sub

    ''' <summary>
    ''' Returns a two-element array of account id and adhoc credit from the first payload entry, or
    ''' an empty string on a non-OK status; callers index the result as an array.
    ''' </summary>
    Public Function getAccount()
        Dim client As RestClient
        client = New RestClient(Form1.server & "/api/Account")
        Dim request As New RestRequest(Method.GET)
        ' Depends on Form1.token, which connect_btn_Click sets from auth before calling this.
        request.AddHeader("Authorization", " Bearer " & Form1.token)
        Dim response As IRestResponse = client.Execute(request)
        Dim content As String = response.Content

        If response.StatusCode = HttpStatusCode.OK Then
            Dim jss As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(content)
            Dim json_payload = jss("payload")
            Dim id As String = json_payload(0)("id")
            Dim credit As String = json_payload(0)("adhocCredit")
            Return {id, credit}
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Posts a client-credentials grant and returns payload.access_token, or an empty string on a
    ''' non-OK status, which connect_btn_Click reads as bad credentials.
    ''' </summary>
    Public Function auth(ByVal id As String, ByVal secret As String)
        Dim client As RestClient
        client = New RestClient(Form1.server & "/access/token")
        Dim request As New RestRequest(Method.POST)
        request.AddHeader("Content-Type", "application/json")
        ' The JSON body is assembled by string concatenation, so id and secret are inserted
        ' verbatim between quotes.
        request.AddParameter("application/json", "{""client_id"":""" & id & """," & vbLf &
"""grant_type"":""client_credentials""," & vbLf &
"""client_secret"":""" & secret & """" & vbLf &
"}", ParameterType.RequestBody)
        Dim response As IRestResponse = client.Execute(request)
        Dim content As String = response.Content

        If response.StatusCode = HttpStatusCode.OK Then
            Dim jss As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(content)
            Dim json_payload = jss("payload")

            Dim token As String = json_payload("access_token")
            Return token
        Else
            Return ""
        End If
    End Function

    Private Sub connect_btn_Click(sender As Object, e As EventArgs) Handles connect_btn.Click
        Try
            Dim token = auth(cID.Text, Secret.Text)
            If token <> "" Then
                Form1.token = token

                ' A failure while saving or deleting mrem.dat only shows a message; sign-in
                ' continues.
                Try
                    If CheckBox1.Checked = True Then
                        Dim writer As System.IO.StreamWriter
                        ' The file holds the client id on its first line and the secret, protected for
                        ' this user, on its second; leaving the box unchecked deletes it.
                        writer = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath & "\mrem.dat", False)
                        writer.WriteLine(cID.Text)
                        ' ProtectedData with CurrentUser scope ties the stored secret to the
                        ' current Windows user, so only that user can unprotect it.
                        writer.WriteLine(Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(Secret.Text), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)))
                        writer.Close()
                    Else
                        If My.Computer.FileSystem.FileExists(Application.StartupPath & "\mrem.dat") Then
                            Kill(Application.StartupPath & "\mrem.dat")
                        End If
                    End If
                Catch ex As Exception
                    MessageBox.Show("Unable to create a file in the installation folder. Please install the program in a path with write permission.", "Error")

                End Try
                ' The form closes before the account lookup, but the handler keeps running, so the
                ' label, the credit check and the messages below still take effect.
                Me.Close()
                Dim acc_credit = getAccount()
                Dim acc_name As Double = acc_credit(1)
                ' Credit is rounded to two places, away from zero, for display only. Example:
                ' "12.345" shows as 12.35 and, being under 15, sets Form1.credit to False.
                acc_name = Math.Round(acc_name, 2, MidpointRounding.AwayFromZero)
                creditLbl.Text = "Available credit: " & acc_name.ToString()

                If acc_credit(1) < 15 Then

                    Form1.credit = False
                    MessageBox.Show("You need 15 credits to run MIA processing, please top up your acount and try again.")
                    Exit Sub
                Else
                    ' At 15 or more, the base-import step is marked done and the process button is
                    ' enabled.
                    Form1.ImportBaseButton.IconToggled = True
                    Form1.credit = True
                    Form1.ProcessButton.Enabled = True
                    MessageBox.Show("You can now proceed with the next step and process your log file.")

                End If

            Else
                MessageBox.Show("Invalid account credentials.", "Warning!")

                Exit Sub
            End If


        Catch ex As Exception
            MessageBox.Show("Unable to connect to the server, please check your login details and try again.", "Warning")
            Exit Sub
        End Try

    End Sub

    Private Sub coord_label_base_station_TextChanged(sender As Object, e As EventArgs) Handles coord_label_base_station.TextChanged
        UpdateCSChangeButtonPosition()
    End Sub

    Private Sub base_station_cs_change_button_Click(sender As Object, e As EventArgs) Handles base_station_cs_change_button.Click
        ' Both flags are set before the modal dialog opens so CS_form reads them when it starts.
        Form1.base_cs = True
        CS_form.ShowAllDatums = True
        CS_form.ShowDialog()
    End Sub

    ''' <summary>
    ''' Reads year, month, day, hour, minute and second from fields 1 to 6 of an epoch line; the
    ''' token before the year stays at index 0. Returns DateTime.MinValue when the fields form no
    ''' valid date and never returns Nothing.
    ''' </summary>
    Private Function GetObservationDateTime(line As String, roundUp As Boolean) As DateTime?
        Dim dateOfObservation As DateTime = DateTime.MinValue

        Do Until InStr(line, "  ") = 0
            line = Replace(line, "  ", " ")
            'Keep replacing until they are single spaces
        Loop

        Dim breakdown() As String = line.Split(" ")

        ' TryParse uses the current culture, so the seconds field's "." becomes the local decimal
        ' separator. Example: "30.0000000" becomes "30,0000000" under a comma culture.
        If Form1.decimal_char <> "." Then breakdown(6) = breakdown(6).Replace(".", Form1.decimal_char)

        Dim yr, mo, dy, hr, min, sec As Int32
        Dim roundedUp As Boolean

        ' The Int32 variables receive the Double result through a ByRef conversion that rounds, so
        ' seconds reach this point already as whole numbers: 59.6 and 59.5 both become 60.
        Double.TryParse(breakdown(1), yr)
        ' Two-digit years are taken as 20xx, so 23 becomes 2023.
        If yr <= 99 Then yr += 2000
        Double.TryParse(breakdown(2), mo)
        Double.TryParse(breakdown(3), dy)
        Double.TryParse(breakdown(4), hr)
        Double.TryParse(breakdown(5), min)
        Double.TryParse(breakdown(6), sec)

        roundedUp = False

        '' Rather than simply rounding the seconds down to the nearest integer,
        '' round seconds of 59.5 or higher to the next whole minute
        If roundUp Then
            ' A seconds value of 60 cannot go into a DateTime; with roundUp it becomes 59 plus one
            ' added second. Example: 12:34:59.6 is stored as 12:35:00. Without roundUp it is
            ' clamped to 12:34:59.
            If sec = 60 Or Math.Ceiling(sec) = 60 Then
                sec = 59
                roundedUp = True
            End If
        Else
            If sec = 60 Then sec = 59

        End If

        Try
            dateOfObservation = New DateTime(yr, mo, dy, hr, min, sec, DateTimeKind.Utc)
            If roundedUp Then dateOfObservation = dateOfObservation.AddSeconds(1)
        Catch ex As Exception
            'Just ingore... something wrong with the input
        End Try

        Return dateOfObservation

    End Function

    ''' <summary>
    ''' Refreshes Form1's baseline labels from the base coordinates in N_cs, E_cs and H_cs. Labels
    ''' are cleared when there are no base RINEX files or BaseLog is blank, left unchanged when any
    ''' coordinate fails to parse, and set to "-" on an exception.
    ''' </summary>
    Public Sub UpdateBaselineInfo()
        Try
            If Form1.base_rinex_files Is Nothing OrElse Form1.base_rinex_files.Length = 0 Then
                Form1.BaselineDistanceDescriptionLabel.Text = String.Empty
                Form1.BaselineDistanceWarningLabel.Visible = False
                Exit Sub
            End If

            Dim N, E, H As Double
            If Double.TryParse(N_cs.Text, N) AndAlso
               Double.TryParse(E_cs.Text, E) AndAlso
               Double.TryParse(H_cs.Text, H) Then

                If String.IsNullOrWhiteSpace(BaseLog.Text) Then
                    Form1.BaselineDistanceDescriptionLabel.Text = String.Empty
                    Form1.BaselineDistanceWarningLabel.Visible = False
                    Exit Sub
                End If

                Dim res As ArrayList = New ArrayList

                ' With a custom coordinate system, E, N and H go through coords_to_wgs first;
                ' otherwise E and N are used directly as longitude and latitude, so res holds
                ' longitude, latitude, height.
                If Form1.Custom_CS Then

                    res = New ArrayList
                    res.AddRange(Form1.coords_to_wgs(E, N, H))
                Else
                    res = New ArrayList({E, N, H})
                End If

                Dim range = Form1.GetDistanceRange(CDbl(res(1)), CDbl(res(0)))

                ' A spread of at least 0.1 shows min - max, otherwise only the maximum. Example:
                ' (18.42, 18.47) shows "18.5 km", and (12.0, 25.3) shows "12 - 25.3 km".
                If range.Item2 - range.Item1 >= 0.1 Then
                    Form1.BaselineDistanceDescriptionLabel.Text = $"{Math.Round(range.Item1, 1)} - {Math.Round(range.Item2, 1)} {IIf(Form1.isUS, "mi", "km")}"
                Else
                    Form1.BaselineDistanceDescriptionLabel.Text = $"{Math.Round(range.Item2, 1)} {IIf(Form1.isUS, "mi", "km")}"
                End If

                ' Thresholds of 30 and 20 are compared in whichever unit GetDistanceRange returns,
                ' miles or km, matching the label. In the (12.0, 25.3) example the long-baseline
                ' warning is shown.
                If range.Item2 > 30 Then
                    Form1.BaselineDistanceWarningLabel.Visible = True
                    Form1.BaselineDistanceWarningLabel.Text = "Warning: Very long baseline – accuracy degradation likely"
                ElseIf range.Item2 > 20 Then
                    Form1.BaselineDistanceWarningLabel.Visible = True
                    Form1.BaselineDistanceWarningLabel.Text = "Warning: Long baseline – accuracy may be reduced"
                Else
                    Form1.BaselineDistanceWarningLabel.Visible = False
                End If
                End If

        Catch ex As Exception
            Form1.BaselineDistanceDescriptionLabel.Text = "-"
            Form1.BaselineDistanceWarningLabel.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs a tool from the application folder without a window and blocks the calling thread until
    ''' it exits; the exit code is not returned.
    ''' </summary>
    Private Sub RunExternalTool(exeName As String, arguments As String)
        Dim exePath As String = IO.Path.Combine(Application.StartupPath, exeName)
        Dim psi As New ProcessStartInfo(exePath, arguments) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }

        Using proc As New Process()
            proc.StartInfo = psi

            proc.Start()

            ' Output and error streams are read asynchronously so a full pipe cannot stall the
            ' child; no handlers are attached, so the text is dropped.
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()

            proc.WaitForExit()
        End Using
    End Sub

End Class
