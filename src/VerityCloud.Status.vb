' Tracks photo-to-3D jobs on the photoscene API at My.Settings.AutodeskApi and shows their
' progress in status_gridview, then hands a finished scene to the service at
' My.Settings.FourDMapperApp and charges the account. Job records come from pq.txt in the working
' folder, one comma-separated line per job holding a display name, the job id and a third value
' shown in grid column 2. update_button_Click builds the grid rows in file order, and
' start_updating, run on a background thread by update_status, later rewrites those same rows by
' position, so both must see the same non-empty lines in the same order. The web calls rely on
' autodesk_token and scene_id being set beforehand, and autodesk_auth is called before each batch
' of lookups.
Imports System.drawing
Imports System.Windows.Forms
Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft
Imports System
Imports DotSpatial.Projections
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Threading
Imports System.Net
Imports System.net.Mail



Partial Public Class VerityCloud
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so every instance of the form uses one amount; it is sent as a string in the charge
    ''' request and quoted in the charge mail body.
    ''' </summary>
    Public Shared amount_to_charge As Double

    ''' <summary>
    ''' Its selected item is copied into gsd by gsd_box_SelectedIndexChanged.
    ''' </summary>
    Friend WithEvents gsd_box As System.Windows.Forms.ComboBox


    ''' <summary>
    ''' Sends a POST with the bearer token to the photoscene URL for the current scene_id and
    ''' returns the "msg" field of the JSON reply. Any failure, whether in the request, the parse or
    ''' a missing "msg" key, is swallowed and yields an empty string.
    ''' </summary>
    Public Function autodesk_process() As String
        ' looking up autodesk status

        Dim request As WebRequest = WebRequest.Create(New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/photoscene/" & scene_id))
        Dim json_response As String = ""
        request.PreAuthenticate = True
        request.Headers.Add("Authorization", "Bearer " & autodesk_token)
        request.ContentType = "application/json"
        request.Method = "POST"
        Try
            Using WebResponse As Stream = request.GetResponse().GetResponseStream()
                Dim reader As New StreamReader(WebResponse)
                Dim json_ans As String = reader.ReadToEnd()
                reader.Close()
                WebResponse.Close()

                Dim json_string = json_ans
                Dim values = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json_string)
                json_response = values("msg")

                Return json_response


            End Using
        Catch : End Try
        Return json_response
    End Function
    ''' <summary>
    ''' Reads the properties of the current scene_id with a GET, the WebRequest default since Method
    ''' is not set, and returns the value of the fourth top-level entry of the reply, so the result
    ''' depends on the order of the keys the service sends. On any failure it shows a message box
    ''' and returns an empty string.
    ''' </summary>
    Private Function autodesk_properties() As String
        ' it seems this is filed with all the data related to a specific job
        Dim request As WebRequest = WebRequest.Create(New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/photoscene/" & scene_id & "/properties"))
        Dim json_response As String = ""
        request.PreAuthenticate = True
        request.Headers.Add("Authorization", "Bearer " & autodesk_token)

        Try
            Using WebResponse As Stream = request.GetResponse().GetResponseStream()
                Dim reader As New StreamReader(WebResponse)
                Dim json_ans As String = reader.ReadToEnd()
                reader.Close()
                WebResponse.Close()

                Dim json_string = json_ans

                Dim values = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json_string)
                Dim keyValuePairs As List(Of KeyValuePair(Of String, Object)) = values.ToList()

                    json_response = (keyValuePairs.ToString())
                Return keyValuePairs(3).Value.ToString()


            End Using
        Catch
            MessageBox.Show("Connection Interrupted!")
        End Try
        Return json_response
    End Function

    ''' <summary>
    ''' The polling thread starts only while update_button.Tag is 0; update_button_Click raises Tag
    ''' after each complete pass. Being a background thread, it ends with the application instead of
    ''' keeping the process alive.
    ''' </summary>
    Public Sub update_status()
        If update_button.Tag = 0 Then
            ' stopping unwanted events
            Dim thrd As System.Threading.Thread = New Thread(AddressOf start_updating)
            thrd.IsBackground = True
            thrd.Start()
        End If
    End Sub
    ''' <summary>
    ''' Takes an Object so that it matches the parameterized start delegate of Thread.
    ''' </summary>
    Public Sub start_updating(nn As Object)
        ' An exception in one pass (for example a row index past the grid) is swallowed and
        ' polling carries on with the next pass.
        Try
            If My.Computer.FileSystem.FileExists("pq.txt") Then
                While True
                    Try
                    ' A pass runs when the minutes since start_time are a multiple of 3; with
                    ' start_time 10, the minutes 13, 16 and 19 qualify. Passes repeat back to back
                    ' for as long as the current minute qualifies.
                    If (Date.Now.Minute - start_time) Mod 3 = 0 Then
                        ' meaning it is the third minute, updating every 3 minutes so the report would come out

                        Dim row_ind As Integer = 0
                        Dim report_link As String = ""  ' making sure the the link is reset. 
                        Dim report_4dmapper As String = ""  ' making sure the the link is reset. 

                        ' The token is refreshed only when the minute difference is a multiple of
                        ' both 3 and 20, for example when the current minute equals start_time.
                        If (Date.Now.Minute - start_time) Mod 20 = 0 Then
                            autodesk_auth()
                        End If
                        Dim all_checked
                        all_checked = New ArrayList
                        Application.DoEvents()
                        ' The file is reread on every pass, so changes to pq.txt show up in the
                        ' next pass.
                        Dim paths() As String = IO.File.ReadAllLines("pq.txt")
                        ' adding to the grid result
                        For Each line In paths
                            ' Blank lines are skipped without advancing row_ind, which matches
                            ' update_button_Click adding no row for them.
                            If line <> "" Then
                                Dim pack As String() = line.Split(",")
                                ' The status is the progress message and the percentage joined by
                                ' a space; for message M and progress 100 it is "M 100", which
                                ' passes the next test and fetches the report link.
                                ' Contains("100") matches the digits anywhere in the text. Any
                                ' status containing "ERROR" marks the row as failed, and anything
                                ' else leaves both links at "NA".
                                Dim status As String = autodesk_progress(pack(1))
                                If status.Contains("100") And status.Contains("ERROR") = False Then
                                    report_link = get_report(pack(1))  ' collecting the reports url if its done

                                    report_4dmapper = My.Settings.FourDMapperApp
                                ElseIf status.Contains("ERROR") Then

                                    report_link = "ERROR"
                                    report_4dmapper = "NA"
                                Else
                                    report_link = "NA"
                                    report_4dmapper = "NA"

                                End If
                                ' Invoke runs this on the UI thread that owns the grid and waits
                                ' for it to finish, so the captured row_ind, status and link
                                ' values are read before the loop changes them. Split(" ")(1)
                                ' takes the word after the first space: "M 42" shows as "Process :
                                ' 42%", and the lone space returned after a failed lookup shows as
                                ' "Process : %".
                                status_gridview.Invoke(Sub()
                                                           status_gridview.Rows(row_ind).Cells(1).Value = "Process : " & status.Split(" ")(1) & "%"
                                                           status_gridview.Rows(row_ind).Cells(4).Value = report_4dmapper
                                                           status_gridview.Rows(row_ind).Cells(3).Value = report_link
                                                           status_gridview.Update()
                                                       End Sub)
                                row_ind = row_ind + 1
                                report_link = "" ' making sure the the link is reset
                            End If

                        Next

                    End If

                    Catch : End Try
                End While
            End If
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from pq.txt on the UI thread, one row per non-empty line, with the columns
    ''' name, progress, third field, report link and app link. The button is disabled for the pass,
    ''' and DoEvents lets its new text paint before the blocking web calls begin.
    ''' </summary>
    Private Sub update_button_Click(sender As Object, e As EventArgs) Handles update_button.Click
        If My.Computer.FileSystem.FileExists("pq.txt") Then
            Dim row_ind As Integer = 0
            Dim report_link As String = ""  ' making sure the the link is reset. 
            Dim report_4dmapper As String = ""  ' making sure the the link is reset. 


            ' Clearing first keeps row_ind equal to the index of each row as it is added.
            status_gridview.Rows.Clear()
            report_4dmapper = ""
            update_button.Text = "Updating..."
            update_button.Enabled = False
            autodesk_auth()
            Dim all_checked
            all_checked = New ArrayList
            Application.DoEvents()
            Dim paths() As String = IO.File.ReadAllLines("pq.txt")
            ' adding to the grid result
            Try
                ' Any exception, such as a line with fewer than three fields, ends the whole pass
                ' with a warning and keeps the rows added so far.
                For Each line In paths
                    If line <> "" Then
                        Dim pack As String() = line.Split(",")
                        Dim status As String = autodesk_progress(pack(1))
                        If status.Contains("100") And status.Contains("ERROR") = False Then
                            report_link = get_report(pack(1))  ' collecting the reports url if its done

                            report_4dmapper = My.Settings.FourDMapperApp
                        ElseIf status.Contains("ERROR") Then

                            report_link = "ERROR"
                            report_4dmapper = "NA"
                        Else
                            report_link = "NA"
                            report_4dmapper = "NA"

                        End If
                        status_gridview.Rows.Add({pack(0), "Processing : " & status.Split(" ")(1) & "%", pack(2), report_link, report_4dmapper})
                        status_gridview.Update()

                        status_gridview.Rows(row_ind).Cells(4).Value = report_4dmapper
                        status_gridview.Rows(row_ind).Cells(3).Value = report_link  ' inserting the report and 4dmapper link whenever ready
                        status_gridview.Update()
                        row_ind = row_ind + 1
                        report_link = "" ' making sure the the link is reset

                    End If

                Next
                update_button.Text = "Update Status"
                update_button.Enabled = True
                ' This is reached only when every line was processed without an exception. The
                ' Finally block below restores the button in either case.
                update_button.Tag = update_button.Tag + 1

            Catch
                MessageBox.Show("Unable to update the status, please try again.", "Warning!")
            Finally
                update_button.Text = "Update Status"
                update_button.Enabled = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only cells in link columns act: a value other than "NA" is passed to Process.Start, which
    ''' opens a URL with the default handler. Any error from reading the cell or starting it is
    ''' ignored.
    ''' </summary>
    Private Sub status_gridview_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles status_gridview.CellContentClick
        'opening the results based on the links clicked on

        If e.RowIndex >= 0 Then
            Dim dtaggv As DataGridView = CType(sender, DataGridView)
            Try
                If TypeOf dtaggv.Columns(e.ColumnIndex) Is DataGridViewLinkColumn Then
                    Dim cellValue1 As Object = dtaggv(e.ColumnIndex, e.RowIndex).Value
                    If Not (cellValue1 = "NA") Then
                        System.Diagnostics.Process.Start(cellValue1)
                    End If
                End If
            Catch : End Try
        End If

    End Sub

    ''' <summary>
    ''' Asks the FourDMapperApp service to import the current scene_id under selected_project, then
    ''' charges amount_to_charge. The import counts as done once post returns something other than
    ''' Nothing.
    ''' </summary>
    Public Sub autodesk_to_4dmapper()
        ' moving the project to 4dmapper account
        Dim tokenizer = New Uri(My.Settings.FourDMapperApp & "/v1/auth")
        Dim counter As Integer = 0

        While True
            ' getting the link and the token first-----------------------------------/.
            Dim uri As Uri = New Uri(My.Settings.FourDMapperApp & "/v1/extprocessing/autodesk/photo-to-3d/" & scene_id)

            '---------------------------making the payload to start the job
            Dim jsonStringBuilder As StringBuilder = New StringBuilder()
            Using writer As JsonWriter = New JsonTextWriter(New StringWriter(jsonStringBuilder))

                writer.Formatting = Formatting.Indented
                writer.WriteStartObject()

                writer.WritePropertyName("projectName")
                ' For project P the body is {"projectName": "P/Ortho_DSM", "title": "P_"}.
                writer.WriteValue(selected_project & "/Ortho_DSM")
                writer.WritePropertyName("title")
                writer.WriteValue(selected_project & "_")
                writer.WriteEnd()
            End Using
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonStringBuilder.ToString())
            '------------------------------------------
            counter = counter + 1
            ' Each attempt raises counter first; after the 10th failure a warning is shown and the
            ' method exits before any charge, so at most nine 5-second sleeps, 45 seconds, pass
            ' before it gives up.
            Dim response = post(uri, byteArray, "application/json", "POST")

            If response IsNot Nothing Then
                Dim values = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response)
                Exit While
            End If
            If counter >= 10 Then

                MessageBox.Show("Unable to copy the results to your 4DMapper account, please check your connection or conatct us.", "Warning!")
                Exit Sub
            Else
                Thread.Sleep(5000)
            End If

        End While

        '--------------------------------------------------charging the account.
        Dim uri_charge As Uri = New Uri(My.Settings.FourDMapperApp & "/v1/user/chargeAccount")

        '---------------------------making the payload to start the job
        Dim jsonStringBuilder_charge As StringBuilder = New StringBuilder()
        Using writer As JsonWriter = New JsonTextWriter(New StringWriter(jsonStringBuilder_charge))

            writer.Formatting = Formatting.Indented
            writer.WriteStartObject()

            writer.WritePropertyName("amount")
            ' The amount goes out as a JSON string rather than a number, formatted by the current
            ' culture, so 12.5 becomes "12.5" or "12,5" depending on the decimal separator.
            writer.WriteValue(amount_to_charge.ToString)
            writer.WriteEnd()
        End Using
        Dim byteArray_charge As Byte() = Encoding.UTF8.GetBytes(jsonStringBuilder_charge.ToString())
        '------------------------------------------

        Dim response_charge = post(uri_charge, byteArray_charge, "application/json", "POST")

        If response_charge IsNot Nothing Then
            Dim values_charge = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response_charge)
        End If
    End Sub
    ''' <summary>
    ''' Mails the accounts address about whether deducting amount_to_charge from user_email worked,
    ''' and the done flag picks the wording. The mail goes over SMTP with SSL on port 25, and any
    ''' error while building or sending it is swallowed.
    ''' </summary>
    Private Sub send_charged_mail(done As Boolean)
        Dim mail As New System.Net.Mail.MailMessage()
        Dim smtp = New SmtpClient("mail.company.example")


        mail.Subject = "Account Charge Status"
        Try


            Dim body As String
            If done Then
                body = "Successfully deducted : " & amount_to_charge.ToString & " from " & user_email
            Else
                body = "Error deducting " & amount_to_charge.ToString & " from " & user_email

            End If

            smtp.Credentials = New NetworkCredential("process@company.example", "SMTP_PASSWORD")
            mail.From = New MailAddress("contact@company.example")
            mail.To.Add("accounts@company.example")

            mail.Body = body

            smtp.EnableSsl = True
            smtp.Port = 25
            smtp.Send(mail)
        Catch

        End Try



    End Sub

    Private Sub ImageGridView_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles ImageGridView.CellContentClick

    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        System.Diagnostics.Process.Start("http://www.cloudportal.example")
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        System.Diagnostics.Process.Start(My.Settings.FourDMapperApp)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button2_Click_1(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button2_Click_2(sender As Object, e As EventArgs)

        ' unused feature
    End Sub

    Private Sub gsd_box_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gsd_box.SelectedIndexChanged
        'giving UI result for gsd when selected from the options
        gsd = gsd_box.SelectedItem.ToString
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs)

    End Sub

    Private Sub GroupBox3_Enter(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button1_Click_2(sender As Object, e As EventArgs) Handles Button1.Click

    End Sub

    ''' <summary>
    ''' Authenticates, then reads the properties of one fixed scene through autodesk_properties;
    ''' scene_id keeps that value afterwards, so later calls that use scene_id act on the same
    ''' scene.
    ''' </summary>
    Private Sub Button2_Click_3(sender As Object, e As EventArgs) Handles Button2.Click

        autodesk_auth()


        scene_id = "BJBMElIOmod1B4SLzd5nJazI9SiYe8cAHz2TnoxuhwE"
        autodesk_properties()



    End Sub

    ''' <summary>
    ''' marks.xml is resolved against the working folder, like pq.txt, and is deleted when the form
    ''' closes.
    ''' </summary>
    Private Sub VerityCloud_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If My.Computer.FileSystem.FileExists("marks.xml") Then
            Kill("marks.xml")
        End If
    End Sub
    ''' <summary>
    ''' GETs the progress resource for job_id and reads the third top-level entry of the reply as an
    ''' object with "progressmsg" and "progress" fields, which relies on the order the keys arrive
    ''' in. The result is the message, a space, then the progress. On failure a message box appears
    ''' and the result is a lone space, since both parts stay empty.
    ''' </summary>
    Private Function autodesk_progress(job_id As Object) As String
        ' looking up autodesk status

        Dim request As WebRequest = WebRequest.Create(New Uri(My.Settings.AutodeskApi & "/photo-to-3d/v1/photoscene/" + job_id + "/progress"))
        Dim json_response As String = ""
        Dim process_msg As String = ""
        request.PreAuthenticate = True
        request.Headers.Add("Authorization", "Bearer " & autodesk_token)
        request.ContentType = "application/json"
        request.Method = "GET"
        Try
            Using WebResponse As Stream = request.GetResponse().GetResponseStream()
                Dim reader As New StreamReader(WebResponse)
                Dim json_ans As String = reader.ReadToEnd()
                reader.Close()
                WebResponse.Close()

                Dim json_string = json_ans

                Dim values = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json_string)
                Dim keyValuePairs As List(Of KeyValuePair(Of String, Object)) = values.ToList()

                process_msg = (keyValuePairs(2).Value("progressmsg"))
                json_response = (keyValuePairs(2).Value("progress"))

                ' Returning inside Using still disposes the response stream before the value
                ' leaves the method.
                Return process_msg & " " & json_response


            End Using
        Catch
            MessageBox.Show("Connection Interrupted!")
        End Try
        Return process_msg & " " & json_response

    End Function
End Class
