' Declares the controls of a Windows Forms window and handles the click that starts IMU
' corrections. The click handler declines when the shared flag Form1.dj is already True. Otherwise
' it runs add_imu on a new background thread so the window stays responsive. Before starting that
' thread it forces window handles for the controls add_imu invokes on, so handle creation must
' come before the thread starts.
Imports PhotoPPK.MW
Imports PhotoPPK.cls_UTM
Imports RestSharp
Imports System.Web.Script.Serialization
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports PhotoPPK.geotg_form
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml.Serialization
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports Newtonsoft.Json
Imports DotSpatial.Projections

Partial Public Class geotg_form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Control fields declared WithEvents, so Handles clauses such as the one on IMU_Button_Click
    ''' can attach to their events.
    ''' </summary>
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ShutterDelay As System.Windows.Forms.TextBox
    Friend WithEvents MaskAngle As System.Windows.Forms.ComboBox
    Friend WithEvents imu_panel As System.Windows.Forms.Panel
    Friend WithEvents imu_info As System.Windows.Forms.PictureBox
    Friend WithEvents mapper_info As System.Windows.Forms.PictureBox
    Friend WithEvents geotag_info As System.Windows.Forms.PictureBox
    Friend WithEvents chkpoints_info As System.Windows.Forms.PictureBox
    Friend WithEvents csv_info As System.Windows.Forms.PictureBox
    Friend WithEvents reproj_info As System.Windows.Forms.PictureBox
    Friend WithEvents geotag_label As System.Windows.Forms.Label
    Friend WithEvents Label65 As System.Windows.Forms.Label
    Friend WithEvents Label64 As System.Windows.Forms.Label
    Friend WithEvents Label63 As System.Windows.Forms.Label
    Friend WithEvents Label62 As System.Windows.Forms.Label
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents warning2 As System.Windows.Forms.Label
    Friend WithEvents warning As System.Windows.Forms.Label
    Friend WithEvents export_to_kml_btn As PhotoPPK.RoundedButton
    Friend WithEvents reproject_btn As PhotoPPK.RoundedButton
    Friend WithEvents exportgroundphotos As PhotoPPK.RoundedButton
    Friend WithEvents export As PhotoPPK.RoundedButton
    Friend WithEvents geotag As PhotoPPK.RoundedButton
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Button1 As PhotoPPK.RoundedButton
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    ''' <summary>
    ''' Public, unlike most fields here, so code outside this class can reach the button; its Click
    ''' event runs IMU_Button_Click.
    ''' </summary>
    Public WithEvents IMU_Button As PhotoPPK.RoundedButton
    Friend WithEvents SortGridView As System.Windows.Forms.DataGridView
    Friend WithEvents geotag_lbl2 As System.Windows.Forms.Label
    ''' <summary>
    ''' Custom panel type, and one of the four controls whose handle is forced before add_imu
    ''' starts.
    ''' </summary>
    Friend WithEvents imu_pnl As ImuOverlapPanel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Chart2 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Public WithEvents DataGridView2 As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Accuracy As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column9 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column12 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents PictureBox8 As System.Windows.Forms.PictureBox

#Region "BUTTON"

    ''' <summary>
    ''' Returns at once in both paths: either after the message or after starting the worker thread,
    ''' which it never waits on.
    ''' </summary>
    Private Sub IMU_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IMU_Button.Click
        ' The handler only reads Form1.dj and never sets it.
        If Form1.dj = True Then
            MessageBox.Show("IMU corrections already applied.")
            Return
        End If

        Dim ft As New Threading.Thread(AddressOf add_imu)
        ' A background thread does not keep the process alive, so closing the application ends
        ' add_imu even if it is mid-run.
        ft.IsBackground = True
        ' SetApartmentState works only before Start; moved after ft.Start() it would throw a
        ' ThreadStateException.
        ft.SetApartmentState(ApartmentState.STA)
        ' Mono runs Invoke on a control that has no window yet on the calling thread, which then owns
        ' the window; the windows add_imu invokes on are made here, on the UI thread.
        For Each c As Windows.Forms.Control In {imu_panel, PictureBox8, imu_pnl, export}
            ' Reading Handle creates the control's window if it does not exist yet; the string is
            ' discarded and only the side effect matters.
            c.Handle.ToString()
        Next
        ' Started last, after every handle above exists, and not joined, so the UI thread is free
        ' while add_imu runs.
        ft.Start()
    End Sub

#End Region

End Class
