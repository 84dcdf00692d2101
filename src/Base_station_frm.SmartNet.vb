Imports System.IO

Partial Public Class Base_station_frm
    Inherits Form

    Private Async Function get_cors() As Task(Of Integer)
        CS_form.ResetCoordinateSystem()
        CS_form.datum_text.Text = "Ellipsoid"

        Form1.geoid_name = "Ellipsoid"
        Form1.Projection = "WGS84"
        Form1.Custom_CS = False

        Ellipsoid_radio.Checked = True
        Get_cors_btn.Enabled = False
        Dim wellarel = New String() {""}
        Dim envfil As String = ""
        Try
            Leica.Program.Main(wellarel)
        Catch ex As WellarelException
            MessageBox.Show(ex.Message)
            Get_cors_btn.Enabled = True
            Return -1
        Catch ex As Exception
            MessageBox.Show("Sorry, an unexpected error occurred. Please try again later.")
            Get_cors_btn.Enabled = True
            Return -1
        End Try

        Dim XposEndpoint = Leica.Program.apit
        Dim stok = Leica.Program.stok
        Dim lat = 0.0
        Dim lon = 0.0

        Dim Receiver = ""


        Dim startTime = Format(Form1.t_start, "yyyy-MM-dd HH:mm:ss")


        startTime = startTime & "Z"
        Dim endTime = Format(Form1.t_end, "yyyy-MM-dd HH:mm:ss")

        startTime = startTime.Replace(" ", "T")
        Dim southhem As String = " "

        endTime = endTime.Replace(" ", "T")
        Dim pCord(1) As Double
        Dim zCord(0) As Double
        Dim rcord(2) As Double
        Dim rev_cord(2) As Double
        endTime = endTime & "Z"

        rev_cord(0) = Form1.rover_cords(0)
        rev_cord(1) = Form1.rover_cords(1)

        Dim streamString As String()

        Try


            Dim uriString = htp + "://" + Leica.Program.XposHostname + "/xpos/api/Sites/nearest/withData?startTime=" & startTime & "&endTime=" & endTime & "&latitude=" & (rev_cord(1).ToString(Globalization.CultureInfo.InvariantCulture)) & "&Longitude=" & (rev_cord(0).ToString(Globalization.CultureInfo.InvariantCulture)) & "&radiusOfInterest=300000"

            Try
                streamString = getsite(uriString, XposEndpoint, stok)
            Catch ex As WellarelException
                MessageBox.Show(ex.Message)
                Get_cors_btn.Enabled = True
                Return -1
            End Try

            If streamString Is Nothing OrElse streamString.Length = 0 Then
                MessageBox.Show("There is no base station data available for this site at this moment.", "Info")
                Get_cors_btn.Enabled = True
                Return -1
            End If
            Dim pointr = 0

            'Get the data and write into differnet variables

            Integer.TryParse(streamString(0), pointr)
            Receiver = streamString(1)
            Double.TryParse(streamString(2), lon)
            Double.TryParse(streamString(3), lat)
            Integer.TryParse(streamString(0), pointr)
            Double.TryParse(streamString(4), zCord(0))

            Dim utm_zone As String = ""
            Dim teefac
            If Country_lst.SelectedItem.ToString.Contains("Australia") Then

                Dim Heights(0) As Double

                pCord(1) = lat
                pCord(0) = lon
                Heights(0) = zCord(0)
                utm_zone = Form1.get_utm_zone(lat, lon)

                Dim dest_custom_CS = "+proj=utm +zone=" + utm_zone.ToString + " +south +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                Dim dest_custom2_CS = "+proj=utm +zone=" + utm_zone.ToString + " +south +ellps=GRS80 +towgs84=-0.06155,0.01087,0.04019,-0.0394924,-0.0327221,-0.0328979,9.994e-3 +units=m +no_defs"
                teefac = Form1.to_projected(dest_custom_CS, pCord, Heights)
                pCord(0) = teefac(0)
                pCord(1) = teefac(1)
                teefac = Form1.to_geographic(dest_custom2_CS, pCord, Heights)
                pCord(0) = teefac(0)
                pCord(1) = teefac(1)
                Heights(0) = teefac(2)

                streamString(2) = pCord(0).ToString
                streamString(3) = pCord(1).ToString
                streamString(4) = Heights(0).ToString
            End If


            If lat < 0 Then
                southhem = " +south "
            Else
                southhem = " "
            End If



            utm_zone = Form1.get_utm_zone(rev_cord(1), rev_cord(0))
            Dim g2dest4_CS = "+proj=utm +zone=" & utm_zone & southhem & "+ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"

            pCord(0) = rev_cord(0)
            pCord(1) = rev_cord(1)
            zCord(0) = 100
            rcord = Form1.to_projected(g2dest4_CS, pCord, zCord)
            rev_cord(0) = rcord(0)
            rev_cord(1) = rcord(1)
            pCord(0) = lon
            pCord(1) = lat

            rcord = Form1.to_projected(g2dest4_CS, pCord, zCord)
            pCord(0) = rcord(0)
            pCord(1) = rcord(1)

            Dim distBetw As Double


            distBetw = Math.Sqrt((pCord(0) - rev_cord(0)) * (pCord(0) - rev_cord(0)) + (pCord(1) - rev_cord(1)) * (pCord(1) - rev_cord(1))) / 1000
            Dim disttext As String = distBetw.ToString(".##")

            'Get the File id

            Dim fidurl = htp + "://" + Leica.Program.XposHostname + String.Format("/xpos/api/rinex/zulu/{0}?startTime=", pointr) & startTime & "&endTime=" & endTime

            Dim filecol As New Collections.ArrayList
            Dim result = MessageBox.Show("Nearest base station is " & Receiver & ", located approximately " & disttext & " km away. Press Ok to receive the correction data.", "Info", MessageBoxButtons.OKCancel)
            If result = DialogResult.Cancel Then
                Get_cors_btn.Enabled = True
                Return -1
            ElseIf result = DialogResult.OK Then
                Label1.Visible = True


                Try

                    filecol = getfileid(fidurl, XposEndpoint, stok)
                Catch ex As SmartNetException
                    If ex.Message.Contains("Payment Required") Then
                        ErrorWithDetailsForm.ErrorMessageLabel.Text =
                            "SmartNet reported error ""Payment Required"". Please contact SmartNet for support. To assist in resolving the issue you can provide them with the error transcript below."
                    Else
                        ErrorWithDetailsForm.ErrorMessageLabel.Text =
                            "Sorry, an error occurred. Please copy the error details below and provide them along with a description of the issue to support@ppk-vendor.example"
                    End If

                    ErrorWithDetailsForm.ErrorDetailsTextBox.Text =
                        $"Description: Failed to retieve Rinex logs from SmartNet{vbNewLine}Wellarel Software Version: {Application.ProductVersion}{vbNewLine}Exception Message: {ex.Message}{vbNewLine}URL: {ex.Url}{vbNewLine}Response Code: {ex.StatusCode}{vbNewLine}Response Data: {ex.Response}{vbNewLine}Trace: {ex.StackTrace}"
                    ErrorWithDetailsForm.ShowDialog()
                Catch ex As WellarelException
                    MessageBox.Show($"Sorry, SmartNet reported the following error when requesting the correction data: ""{ex.Message}""")
                Catch ex As Exception
                    MessageBox.Show("Sorry, an error occurred when requesting the correction data. Please try again later.")
                End Try

                If filecol.Count = 0 Then
                    Label1.Visible = False
                    Get_cors_btn.Enabled = True
                    Return -1
                End If
                For id As Integer = 0 To filecol.Count - 1

                    Dim new_file_url = htp + "://" + Leica.Program.XposHostname + String.Format("/xpos/api/downloads/rinex/zulu/{0}", filecol(id))
                    Dim Mount_file_name = Form1.cors_dir & "_CORS\" & id.ToString + ".zip"
                    If Not My.Computer.FileSystem.DirectoryExists(Form1.cors_dir & "_CORS") Then
                        Directory.CreateDirectory(Form1.cors_dir & "_CORS")
                    End If
                    If My.Computer.FileSystem.FileExists(Mount_file_name) Then
                        Dim resu As Integer = MessageBox.Show("Corrections already downloaded, would you like to receive them again?", "Info", MessageBoxButtons.OKCancel)
                        If resu = DialogResult.Cancel Then
                            Label1.Visible = False
                            Get_cors_btn.Enabled = True
                            Return -1
                        ElseIf resu = DialogResult.OK Then


                            Get_cors_btn.Enabled = False

                            Dim dirPath = New DirectoryInfo(Form1.cors_dir & "_CORS")
                            Dim filePaths() As String = dirPath.GetFiles("*.*").Select(Function(f) f.FullName).ToArray()
                            For Each filePath As String In filePaths
                                Kill(filePath)
                            Next


                            getfile(new_file_url, XposEndpoint, stok, Mount_file_name)

                        End If
                    Else

                        getfile(new_file_url, XposEndpoint, stok, Mount_file_name)

                    End If
                Next

            End If

        Catch ex As Exception
            MessageBox.Show("Sorry, an error occurred when downloading the correction data. Please try again later.")
            Label1.Visible = False
            Get_cors_btn.Enabled = True
            Return -1
        End Try


        Label1.Visible = False



        Get_cors_btn.Enabled = True
        enter_base_coords_chk.Checked = True
        Form1.ProcessButton.Enabled = True
        N_cs.Text = streamString(3)
        E_cs.Text = streamString(2)
        H_cs.Text = streamString(4)
        BaseHeight.Text = "0"

        Dim d As New DirectoryInfo(Form1.cors_dir & "_CORS")
        Dim weekStartDate = Form1.t_start.ToString("yy")
        Dim extractedList = d.GetFiles("*.*").
            Where(Function(filename) filename.Name.Contains(weekStartDate)).
            Select(Function(f) f.FullName).
            ToList

        Dim baseLogList As List(Of String) = extractedList
        Dim rxf As New Rinex
        Dim rxSuccess = True
        If baseLogList.Count > 1 Then
            Dim dirInfo As FileInfo = New FileInfo(baseLogList.First())
            Dim wildCardMatchedList As String = BaseStationSelectionHelper.FindWildcardPattern(baseLogList.ToArray())
            Dim wildCardFileName As String = ""
            If Not String.IsNullOrEmpty(wildCardMatchedList) Then
                wildCardFileName = wildCardMatchedList
                Form1.base_rinex = Path.Combine(dirInfo.Directory.ToString(), wildCardFileName)
                Form1.base_rinex_files = baseLogList.ToArray()
                BaseLog.Text = Path.Combine(dirInfo.Directory.ToString(), wildCardFileName)
            Else
                rxSuccess = False
            End If
        ElseIf baseLogList.Count > 0 Then
            Form1.base_rinex = baseLogList.First()
            Form1.base_rinex_files = {baseLogList.First()}
            BaseLog.Text = baseLogList.First()
        Else
            rxSuccess = False
        End If

        Dim navigationLogList As New List(Of String)
        If rxSuccess Then
            navigationLogList = rxf.GetNavigationFilePaths(baseLogList.ToArray(), {Form1.AircraftLog.Text})

            If navigationLogList.Count > 0 Then
                Form1.nav_rinex = String.Join(" ", navigationLogList.Select(Function(f) """" & f & """"))
                Form1.rinexNavFiles = navigationLogList.ToArray()
            Else
                Form1.nav_rinex = ""
                Form1.rinexNavFiles = Nothing
            End If
        End If


        If Not rxSuccess Then
            Form1.nav_rinex = ""
            Form1.rinexNavFiles = Nothing
            Form1.ImportBaseButton.IconToggled = False
            MessageBox.Show("There was an issue with the downloaded correction data. Please check and try again later.",
                            "Success")
        Else
            Form1.base_time_labl.Text = Form1.time_label_gps.Text
            If Await ParseObservationFiles(baseLogList.ToArray()) Then
                MessageBox.Show("Successfully downloaded the correction data. You can now proceed with the next step.",
                                "Success")
                Form1.ImportBaseButton.IconToggled = True
            Else
                MessageBox.Show("There was an issue with the downloaded correction data. Please check and try again later.",
                                "Success")
            End If
        End If

        Close()
        Return 0
    End Function

    Private Async Sub Get_cors_btn_Click(sender As Object, e As EventArgs) Handles Get_cors_btn.Click
        Dim envfilecontent = File.ReadAllLines(Application.StartupPath + "\cnts.lst")
        If Country_lst.SelectedIndex < 0 Then
            MessageBox.Show("Please select your country.")
            Exit Sub
        End If


        Dim apcValue As Double
        If Not Double.TryParse(apc_text.Text, apcValue) OrElse apcValue > 0.5 Then
            MessageBox.Show("Invalid phase center, the phase center must be entered in meters.")
            Exit Sub
        End If


        If Country_lst.SelectedItem Is Nothing Then

            Exit Sub
        End If

        For id As Integer = 0 To envfilecontent.Count - 1

            If envfilecontent(id).Contains(Country_lst.SelectedItem.ToString) Then
                Leica.Program.XposHostname = envfilecontent(id - 2).Split(":")(1).Replace(",", "").Replace("""", "").Replace("""", "").Replace(" ", "")
                Exit For
            End If

        Next

        If net_usr.Text <> "" And net_pass.Text <> "" Then


            If remem_chk.Checked Then

                Dim sw As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath + "\rem.lst", False)
                sw.Write(Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(net_usr.Text & "," & net_pass.Text), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)))
                sw.Close()
            Else
                If My.Computer.FileSystem.FileExists(Application.StartupPath + "\rem.lst") Then
                    Kill(Application.StartupPath + "\rem.lst")
                End If


            End If
            Leica.Program.XposUsername = net_usr.Text
            Leica.Program.XposPassword = net_pass.Text
            Await Me.get_cors()
        End If

    End Sub


End Class
