Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Dim ChartArea5 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series9 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Series10 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Me.OpenFileDialog3 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog2 = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog2 = New System.Windows.Forms.FolderBrowserDialog()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.WorkflowLabel = New System.Windows.Forms.Label()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog4 = New System.Windows.Forms.OpenFileDialog()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Z = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.total_events_lbl = New System.Windows.Forms.Label()
        Me.status = New System.Windows.Forms.Label()
        Me.ProcessingPictureBox = New System.Windows.Forms.PictureBox()
        Me.AircraftLog = New System.Windows.Forms.TextBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.Undo_point = New System.Windows.Forms.Button()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Insert = New System.Windows.Forms.Button()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TroubleshootResultsLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.Fixed03StatLabel = New System.Windows.Forms.Label()
        Me.FloatStatLabel = New System.Windows.Forms.Label()
        Me.AutonomousStatLabel = New System.Windows.Forms.Label()
        Me.Fixed15StatLabel = New System.Windows.Forms.Label()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.cmdtext = New System.Windows.Forms.TextBox()
        Me.ppp_ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.model_label = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.view_graph = New System.Windows.Forms.Label()
        Me.MissionDurationWarningLabel = New System.Windows.Forms.Label()
        Me.ObsIntervalWarningLabel = New System.Windows.Forms.Label()
        Me.UpdateAvailableRoundedButton = New PhotoPPK.RoundedButton()
        Me.PreferencesButton = New PhotoPPK.RoundedButton()
        Me.HelpCentreButton = New PhotoPPK.RoundedButton()
        Me.SaveSettingsButton = New PhotoPPK.RoundedButton()
        Me.TimeOverlapGraphPanel = New PhotoPPK.CustomPanel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.DataOverlapGraph = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.LoadSettingsButton = New PhotoPPK.RoundedButton()
        Me.WorkflowPanel = New PhotoPPK.CustomPanel()
        Me.ImportTimestampButton = New PhotoPPK.RoundedButton()
        Me.RenewLicenceLabel = New System.Windows.Forms.Label()
        Me.ActivationLabel = New System.Windows.Forms.Label()
        Me.ImportLogButton = New PhotoPPK.RoundedButton()
        Me.ImportBaseButton = New PhotoPPK.RoundedButton()
        Me.ProcessButton = New PhotoPPK.RoundedButton()
        Me.OpenImageFolderButton = New PhotoPPK.RoundedButton()
        Me.photogrammetry_btn = New System.Windows.Forms.Button()
        Me.InfoPanel = New PhotoPPK.CustomPanel()
        Me.status_lbl = New System.Windows.Forms.Label()
        Me.BaseFilePathLabel = New PhotoPPK.TruncatedLabel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.DroneLogPathLabel = New PhotoPPK.TruncatedLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.events_label = New System.Windows.Forms.Label()
        Me.base_time_labl = New System.Windows.Forms.Label()
        Me.ShutterDelay = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.time_label_gps = New System.Windows.Forms.Label()
        Me.MaskAngle = New System.Windows.Forms.ComboBox()
        Me.BaselineDistanceWarningLabel = New System.Windows.Forms.Label()
        Me.BaselineDistanceDescriptionLabel = New PhotoPPK.TruncatedLabel()
        Me.BaselineDistanceLabel = New System.Windows.Forms.Label()
        Me.VisualMapControl = New PhotoPPK.MapControl()
        Me.TopPanel = New PhotoPPK.CustomPanel()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProcessingPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TimeOverlapGraphPanel.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataOverlapGraph, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WorkflowPanel.SuspendLayout()
        Me.InfoPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog3
        '
        Me.OpenFileDialog3.FileName = "OpenFileDialog3"
        '
        'FolderBrowserDialog2
        '
        Me.FolderBrowserDialog2.Description = "Select destination to download the new version"
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.InitialImage = Nothing
        Me.PictureBox5.Location = New System.Drawing.Point(35, 12)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(199, 55)
        Me.PictureBox5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox5.TabIndex = 161
        Me.PictureBox5.TabStop = False
        '
        'WorkflowLabel
        '
        Me.WorkflowLabel.BackColor = System.Drawing.Color.Transparent
        Me.WorkflowLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WorkflowLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.WorkflowLabel.Location = New System.Drawing.Point(16, 91)
        Me.WorkflowLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.WorkflowLabel.Name = "WorkflowLabel"
        Me.WorkflowLabel.Size = New System.Drawing.Size(245, 29)
        Me.WorkflowLabel.TabIndex = 158
        Me.WorkflowLabel.Text = "Workflow"
        Me.WorkflowLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'OpenFileDialog4
        '
        Me.OpenFileDialog4.FileName = "OpenFileDialog4"
        '
        'OpenFileDialog2
        '
        Me.OpenFileDialog2.Multiselect = True
        '
        'Z
        '
        Me.Z.HeaderText = "Height_Ellipsoid"
        Me.Z.MinimumWidth = 6
        Me.Z.Name = "Z"
        Me.Z.ReadOnly = True
        Me.Z.Width = 125
        '
        'total_events_lbl
        '
        Me.total_events_lbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.total_events_lbl.BackColor = System.Drawing.Color.Transparent
        Me.total_events_lbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.total_events_lbl.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.total_events_lbl.Location = New System.Drawing.Point(390, 982)
        Me.total_events_lbl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.total_events_lbl.Name = "total_events_lbl"
        Me.total_events_lbl.Size = New System.Drawing.Size(374, 24)
        Me.total_events_lbl.TabIndex = 172
        '
        'status
        '
        Me.status.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.status.AutoSize = True
        Me.status.BackColor = System.Drawing.Color.White
        Me.status.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold)
        Me.status.ForeColor = System.Drawing.Color.Coral
        Me.status.Location = New System.Drawing.Point(599, 301)
        Me.status.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(256, 17)
        Me.status.TabIndex = 194
        Me.status.Text = "Reading the log file, please wait..."
        Me.status.Visible = False
        '
        'ProcessingPictureBox
        '
        Me.ProcessingPictureBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ProcessingPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.ProcessingPictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ProcessingPictureBox.Image = My.Resources.Resources.prog
        Me.ProcessingPictureBox.Location = New System.Drawing.Point(749, 354)
        Me.ProcessingPictureBox.Margin = New System.Windows.Forms.Padding(4)
        Me.ProcessingPictureBox.Name = "ProcessingPictureBox"
        Me.ProcessingPictureBox.Size = New System.Drawing.Size(56, 56)
        Me.ProcessingPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.ProcessingPictureBox.TabIndex = 186
        Me.ProcessingPictureBox.TabStop = False
        Me.ProcessingPictureBox.Visible = False
        '
        'AircraftLog
        '
        Me.AircraftLog.Enabled = False
        Me.AircraftLog.Location = New System.Drawing.Point(1317, 785)
        Me.AircraftLog.Margin = New System.Windows.Forms.Padding(2)
        Me.AircraftLog.Name = "AircraftLog"
        Me.AircraftLog.Size = New System.Drawing.Size(166, 20)
        Me.AircraftLog.TabIndex = 207
        Me.AircraftLog.Visible = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(282, 694)
        Me.DataGridView1.Margin = New System.Windows.Forms.Padding(4)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersWidth = 51
        Me.DataGridView1.Size = New System.Drawing.Size(816, 141)
        Me.DataGridView1.TabIndex = 201
        '
        'Undo_point
        '
        Me.Undo_point.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Undo_point.BackColor = System.Drawing.Color.Transparent
        Me.Undo_point.BackgroundImage = CType(resources.GetObject("Undo_point.BackgroundImage"), System.Drawing.Image)
        Me.Undo_point.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Undo_point.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Undo_point.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Undo_point.ForeColor = System.Drawing.Color.SeaShell
        Me.Undo_point.Location = New System.Drawing.Point(993, 651)
        Me.Undo_point.Margin = New System.Windows.Forms.Padding(4)
        Me.Undo_point.Name = "Undo_point"
        Me.Undo_point.Size = New System.Drawing.Size(94, 35)
        Me.Undo_point.TabIndex = 206
        Me.Undo_point.Text = "Undo"
        Me.Undo_point.UseVisualStyleBackColor = False
        Me.Undo_point.Visible = False
        '
        'Label23
        '
        Me.Label23.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label23.AutoSize = True
        Me.Label23.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label23.Image = CType(resources.GetObject("Label23.Image"), System.Drawing.Image)
        Me.Label23.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label23.Location = New System.Drawing.Point(282, 651)
        Me.Label23.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(127, 15)
        Me.Label23.TabIndex = 203
        Me.Label23.Text = "      Fixed (SD <= 0.03)"
        '
        'Insert
        '
        Me.Insert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Insert.BackColor = System.Drawing.Color.Transparent
        Me.Insert.BackgroundImage = CType(resources.GetObject("Insert.BackgroundImage"), System.Drawing.Image)
        Me.Insert.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Insert.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Insert.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Insert.ForeColor = System.Drawing.Color.SeaShell
        Me.Insert.Location = New System.Drawing.Point(971, 651)
        Me.Insert.Margin = New System.Windows.Forms.Padding(4)
        Me.Insert.Name = "Insert"
        Me.Insert.Size = New System.Drawing.Size(119, 35)
        Me.Insert.TabIndex = 202
        Me.Insert.Text = "Insert new point"
        Me.Insert.UseVisualStyleBackColor = False
        Me.Insert.Visible = False
        '
        'Label25
        '
        Me.Label25.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label25.Image = CType(resources.GetObject("Label25.Image"), System.Drawing.Image)
        Me.Label25.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label25.Location = New System.Drawing.Point(722, 651)
        Me.Label25.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(91, 15)
        Me.Label25.TabIndex = 205
        Me.Label25.Text = "     Autonomous"
        '
        'Label24
        '
        Me.Label24.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label24.AutoSize = True
        Me.Label24.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label24.Image = CType(resources.GetObject("Label24.Image"), System.Drawing.Image)
        Me.Label24.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label24.Location = New System.Drawing.Point(610, 651)
        Me.Label24.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(52, 15)
        Me.Label24.TabIndex = 204
        Me.Label24.Text = "      Float"
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label6.Image = CType(resources.GetObject("Label6.Image"), System.Drawing.Image)
        Me.Label6.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label6.Location = New System.Drawing.Point(446, 651)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(127, 15)
        Me.Label6.TabIndex = 208
        Me.Label6.Text = "      Fixed (SD <= 0.15)"
        '
        'TroubleshootResultsLinkLabel
        '
        Me.TroubleshootResultsLinkLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TroubleshootResultsLinkLabel.AutoSize = True
        Me.TroubleshootResultsLinkLabel.Location = New System.Drawing.Point(969, 615)
        Me.TroubleshootResultsLinkLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.TroubleshootResultsLinkLabel.Name = "TroubleshootResultsLinkLabel"
        Me.TroubleshootResultsLinkLabel.Size = New System.Drawing.Size(108, 13)
        Me.TroubleshootResultsLinkLabel.TabIndex = 210
        Me.TroubleshootResultsLinkLabel.TabStop = True
        Me.TroubleshootResultsLinkLabel.Text = "Troubleshoot results?"
        Me.TroubleshootResultsLinkLabel.Visible = False
        '
        'Fixed03StatLabel
        '
        Me.Fixed03StatLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Fixed03StatLabel.AutoSize = True
        Me.Fixed03StatLabel.Location = New System.Drawing.Point(300, 671)
        Me.Fixed03StatLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Fixed03StatLabel.Name = "Fixed03StatLabel"
        Me.Fixed03StatLabel.Size = New System.Drawing.Size(36, 13)
        Me.Fixed03StatLabel.TabIndex = 211
        Me.Fixed03StatLabel.Text = "0 (0%)"
        '
        'FloatStatLabel
        '
        Me.FloatStatLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.FloatStatLabel.AutoSize = True
        Me.FloatStatLabel.Location = New System.Drawing.Point(627, 671)
        Me.FloatStatLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.FloatStatLabel.Name = "FloatStatLabel"
        Me.FloatStatLabel.Size = New System.Drawing.Size(36, 13)
        Me.FloatStatLabel.TabIndex = 212
        Me.FloatStatLabel.Text = "0 (0%)"
        '
        'AutonomousStatLabel
        '
        Me.AutonomousStatLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AutonomousStatLabel.AutoSize = True
        Me.AutonomousStatLabel.Location = New System.Drawing.Point(737, 671)
        Me.AutonomousStatLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.AutonomousStatLabel.Name = "AutonomousStatLabel"
        Me.AutonomousStatLabel.Size = New System.Drawing.Size(36, 13)
        Me.AutonomousStatLabel.TabIndex = 213
        Me.AutonomousStatLabel.Text = "0 (0%)"
        '
        'Fixed15StatLabel
        '
        Me.Fixed15StatLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Fixed15StatLabel.AutoSize = True
        Me.Fixed15StatLabel.Location = New System.Drawing.Point(464, 671)
        Me.Fixed15StatLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Fixed15StatLabel.Name = "Fixed15StatLabel"
        Me.Fixed15StatLabel.Size = New System.Drawing.Size(36, 13)
        Me.Fixed15StatLabel.TabIndex = 214
        Me.Fixed15StatLabel.Text = "0 (0%)"
        '
        'InfoLabel
        '
        Me.InfoLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InfoLabel.BackColor = System.Drawing.Color.Transparent
        Me.InfoLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InfoLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.InfoLabel.Location = New System.Drawing.Point(1121, 91)
        Me.InfoLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(407, 29)
        Me.InfoLabel.TabIndex = 217
        Me.InfoLabel.Text = "Info"
        Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(35, 506)
        Me.WebBrowser1.Margin = New System.Windows.Forms.Padding(4)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(25, 25)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(208, 171)
        Me.WebBrowser1.TabIndex = 159
        Me.WebBrowser1.Url = New System.Uri("", System.UriKind.Relative)
        Me.WebBrowser1.Visible = False
        '
        'cmdtext
        '
        Me.cmdtext.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdtext.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.cmdtext.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.cmdtext.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdtext.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.cmdtext.Location = New System.Drawing.Point(1121, 644)
        Me.cmdtext.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdtext.Name = "cmdtext"
        Me.cmdtext.Size = New System.Drawing.Size(404, 13)
        Me.cmdtext.TabIndex = 119
        Me.cmdtext.Visible = False
        '
        'ppp_ProgressBar
        '
        Me.ppp_ProgressBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ppp_ProgressBar.Location = New System.Drawing.Point(1122, 683)
        Me.ppp_ProgressBar.Margin = New System.Windows.Forms.Padding(4)
        Me.ppp_ProgressBar.Name = "ppp_ProgressBar"
        Me.ppp_ProgressBar.Size = New System.Drawing.Size(407, 28)
        Me.ppp_ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ppp_ProgressBar.TabIndex = 121
        Me.ppp_ProgressBar.Visible = False
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(1314, 811)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(195, 24)
        Me.Label5.TabIndex = 152
        Me.Label5.Text = "Elevation Mask Angle(degree):"
        Me.Label5.Visible = False
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.Color.Transparent
        Me.Label16.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.Teal
        Me.Label16.Location = New System.Drawing.Point(1133, 715)
        Me.Label16.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(152, 25)
        Me.Label16.TabIndex = 94
        Me.Label16.Text = "Camera Model : "
        Me.Label16.Visible = False
        '
        'model_label
        '
        Me.model_label.BackColor = System.Drawing.Color.Transparent
        Me.model_label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.model_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.model_label.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.model_label.Location = New System.Drawing.Point(1123, 743)
        Me.model_label.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.model_label.Name = "model_label"
        Me.model_label.Size = New System.Drawing.Size(365, 25)
        Me.model_label.TabIndex = 91
        Me.model_label.Text = "DJI Phantom4P RTK"
        Me.model_label.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(1121, 683)
        Me.ProgressBar1.Margin = New System.Windows.Forms.Padding(4)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(407, 28)
        Me.ProgressBar1.TabIndex = 118
        Me.ProgressBar1.Visible = False
        '
        'view_graph
        '
        Me.view_graph.AutoSize = True
        Me.view_graph.Cursor = System.Windows.Forms.Cursors.Hand
        Me.view_graph.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.view_graph.ForeColor = System.Drawing.SystemColors.GrayText
        Me.view_graph.Location = New System.Drawing.Point(74, 417)
        Me.view_graph.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.view_graph.Name = "view_graph"
        Me.view_graph.Size = New System.Drawing.Size(115, 13)
        Me.view_graph.TabIndex = 143
        Me.view_graph.Text = "View Flight Path Graph"
        Me.view_graph.Visible = False
        '
        'MissionDurationWarningLabel
        '
        Me.MissionDurationWarningLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MissionDurationWarningLabel.AutoSize = True
        Me.MissionDurationWarningLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.MissionDurationWarningLabel.ForeColor = System.Drawing.Color.DarkOrange
        Me.MissionDurationWarningLabel.Location = New System.Drawing.Point(1120, 234)
        Me.MissionDurationWarningLabel.Name = "MissionDurationWarningLabel"
        Me.MissionDurationWarningLabel.Size = New System.Drawing.Size(164, 13)
        Me.MissionDurationWarningLabel.TabIndex = 218
        Me.MissionDurationWarningLabel.Text = "Warning: Mission length too short"
        Me.MissionDurationWarningLabel.Visible = False
        '
        'ObsIntervalWarningLabel
        '
        Me.ObsIntervalWarningLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ObsIntervalWarningLabel.AutoSize = True
        Me.ObsIntervalWarningLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ObsIntervalWarningLabel.ForeColor = System.Drawing.Color.DarkOrange
        Me.ObsIntervalWarningLabel.Location = New System.Drawing.Point(1119, 356)
        Me.ObsIntervalWarningLabel.Name = "ObsIntervalWarningLabel"
        Me.ObsIntervalWarningLabel.Size = New System.Drawing.Size(164, 13)
        Me.ObsIntervalWarningLabel.TabIndex = 219
        Me.ObsIntervalWarningLabel.Text = "Warning: Mission length too short"
        Me.ObsIntervalWarningLabel.Visible = False
        '
        'UpdateAvailableRoundedButton
        '
        Me.UpdateAvailableRoundedButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UpdateAvailableRoundedButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.UpdateAvailableRoundedButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.UpdateAvailableRoundedButton.BorderColor = System.Drawing.Color.Black
        Me.UpdateAvailableRoundedButton.BorderRadius = 5
        Me.UpdateAvailableRoundedButton.BorderSize = 0
        Me.UpdateAvailableRoundedButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.UpdateAvailableRoundedButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UpdateAvailableRoundedButton.ForeColor = System.Drawing.Color.White
        Me.UpdateAvailableRoundedButton.Icon = My.Resources.Resources.update_available
        Me.UpdateAvailableRoundedButton.IconAlign = PhotoPPK.RoundedButton.IconAlignment.Left
        Me.UpdateAvailableRoundedButton.IconToggled = False
        Me.UpdateAvailableRoundedButton.Location = New System.Drawing.Point(13, 741)
        Me.UpdateAvailableRoundedButton.Margin = New System.Windows.Forms.Padding(4)
        Me.UpdateAvailableRoundedButton.Name = "UpdateAvailableRoundedButton"
        Me.UpdateAvailableRoundedButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.UpdateAvailableRoundedButton.Size = New System.Drawing.Size(248, 40)
        Me.UpdateAvailableRoundedButton.TabIndex = 221
        Me.UpdateAvailableRoundedButton.Text = "Update Available"
        Me.UpdateAvailableRoundedButton.ToggledIcon = CType(resources.GetObject("UpdateAvailableRoundedButton.ToggledIcon"), System.Drawing.Image)
        Me.UpdateAvailableRoundedButton.Visible = False
        '
        'PreferencesButton
        '
        Me.PreferencesButton.BackColor = System.Drawing.Color.Gray
        Me.PreferencesButton.BorderColor = System.Drawing.Color.Transparent
        Me.PreferencesButton.BorderRadius = 5
        Me.PreferencesButton.BorderSize = 0
        Me.PreferencesButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PreferencesButton.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.PreferencesButton.ForeColor = System.Drawing.Color.White
        Me.PreferencesButton.Icon = My.Resources.Resources.settings_white
        Me.PreferencesButton.IconAlign = PhotoPPK.RoundedButton.IconAlignment.Center
        Me.PreferencesButton.IconToggled = False
        Me.PreferencesButton.Location = New System.Drawing.Point(13, 378)
        Me.PreferencesButton.Name = "PreferencesButton"
        Me.PreferencesButton.Size = New System.Drawing.Size(48, 38)
        Me.PreferencesButton.TabIndex = 220
        Me.PreferencesButton.ToggledIcon = Nothing
        '
        'HelpCentreButton
        '
        Me.HelpCentreButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpCentreButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.HelpCentreButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.HelpCentreButton.BorderColor = System.Drawing.Color.Transparent
        Me.HelpCentreButton.BorderRadius = 5
        Me.HelpCentreButton.BorderSize = 0
        Me.HelpCentreButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpCentreButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.HelpCentreButton.ForeColor = System.Drawing.Color.White
        Me.HelpCentreButton.Icon = Nothing
        Me.HelpCentreButton.IconToggled = False
        Me.HelpCentreButton.Location = New System.Drawing.Point(1407, 10)
        Me.HelpCentreButton.Margin = New System.Windows.Forms.Padding(4)
        Me.HelpCentreButton.Name = "HelpCentreButton"
        Me.HelpCentreButton.Size = New System.Drawing.Size(121, 35)
        Me.HelpCentreButton.TabIndex = 215
        Me.HelpCentreButton.Text = "Help Centre"
        Me.HelpCentreButton.ToggledIcon = Nothing
        '
        'SaveSettingsButton
        '
        Me.SaveSettingsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveSettingsButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.SaveSettingsButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.SaveSettingsButton.BorderColor = System.Drawing.Color.Transparent
        Me.SaveSettingsButton.BorderRadius = 5
        Me.SaveSettingsButton.BorderSize = 0
        Me.SaveSettingsButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SaveSettingsButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SaveSettingsButton.ForeColor = System.Drawing.Color.White
        Me.SaveSettingsButton.Icon = Nothing
        Me.SaveSettingsButton.IconToggled = False
        Me.SaveSettingsButton.Location = New System.Drawing.Point(1269, 10)
        Me.SaveSettingsButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SaveSettingsButton.Name = "SaveSettingsButton"
        Me.SaveSettingsButton.Size = New System.Drawing.Size(130, 35)
        Me.SaveSettingsButton.TabIndex = 157
        Me.SaveSettingsButton.Text = "Save Settings"
        Me.SaveSettingsButton.ToggledIcon = Nothing
        '
        'TimeOverlapGraphPanel
        '
        Me.TimeOverlapGraphPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TimeOverlapGraphPanel.BorderColor = System.Drawing.Color.Gainsboro
        Me.TimeOverlapGraphPanel.BorderSides = System.Windows.Forms.Border3DSide.All
        Me.TimeOverlapGraphPanel.BorderThickness = 1
        Me.TimeOverlapGraphPanel.Controls.Add(Me.Label11)
        Me.TimeOverlapGraphPanel.Controls.Add(Me.Label10)
        Me.TimeOverlapGraphPanel.Controls.Add(Me.Label8)
        Me.TimeOverlapGraphPanel.Controls.Add(Me.PictureBox4)
        Me.TimeOverlapGraphPanel.Controls.Add(Me.PictureBox2)
        Me.TimeOverlapGraphPanel.Controls.Add(Me.DataOverlapGraph)
        Me.TimeOverlapGraphPanel.Location = New System.Drawing.Point(1122, 521)
        Me.TimeOverlapGraphPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.TimeOverlapGraphPanel.Name = "TimeOverlapGraphPanel"
        Me.TimeOverlapGraphPanel.Padding = New System.Windows.Forms.Padding(4)
        Me.TimeOverlapGraphPanel.Size = New System.Drawing.Size(406, 154)
        Me.TimeOverlapGraphPanel.TabIndex = 161
        Me.TimeOverlapGraphPanel.TabStop = False
        Me.TimeOverlapGraphPanel.Visible = False
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Transparent
        Me.Label11.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Teal
        Me.Label11.Location = New System.Drawing.Point(12, 16)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(379, 24)
        Me.Label11.TabIndex = 162
        Me.Label11.Text = "Time overlap graph of base station and PPK rinex files"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.DimGray
        Me.Label10.Location = New System.Drawing.Point(323, 40)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(38, 24)
        Me.Label10.TabIndex = 163
        Me.Label10.Text = "PPK:"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.Transparent
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.DimGray
        Me.Label8.Location = New System.Drawing.Point(323, 64)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(48, 24)
        Me.Label8.TabIndex = 162
        Me.Label8.Text = "Base:"
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = My.Resources.Resources.r
        Me.PictureBox4.Location = New System.Drawing.Point(373, 41)
        Me.PictureBox4.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(15, 11)
        Me.PictureBox4.TabIndex = 162
        Me.PictureBox4.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.b
        Me.PictureBox2.Location = New System.Drawing.Point(373, 66)
        Me.PictureBox2.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(15, 11)
        Me.PictureBox2.TabIndex = 161
        Me.PictureBox2.TabStop = False
        '
        'DataOverlapGraph
        '
        Me.DataOverlapGraph.BackColor = System.Drawing.Color.Transparent
        Me.DataOverlapGraph.BorderlineColor = System.Drawing.Color.Transparent
        ChartArea5.BackColor = System.Drawing.Color.Transparent
        ChartArea5.BorderWidth = 0
        ChartArea5.Name = "ChartArea1"
        Me.DataOverlapGraph.ChartAreas.Add(ChartArea5)
        Me.DataOverlapGraph.Location = New System.Drawing.Point(24, 100)
        Me.DataOverlapGraph.Margin = New System.Windows.Forms.Padding(4)
        Me.DataOverlapGraph.Name = "DataOverlapGraph"
        Series9.ChartArea = "ChartArea1"
        Series9.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.FastLine
        Series9.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Series9.Name = "Series1"
        Series10.ChartArea = "ChartArea1"
        Series10.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.FastLine
        Series10.Color = System.Drawing.Color.Teal
        Series10.Name = "Series2"
        Me.DataOverlapGraph.Series.Add(Series9)
        Me.DataOverlapGraph.Series.Add(Series10)
        Me.DataOverlapGraph.Size = New System.Drawing.Size(361, 80)
        Me.DataOverlapGraph.TabIndex = 160
        Me.DataOverlapGraph.Text = "Chart2"
        '
        'LoadSettingsButton
        '
        Me.LoadSettingsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LoadSettingsButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.LoadSettingsButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.LoadSettingsButton.BorderColor = System.Drawing.Color.Transparent
        Me.LoadSettingsButton.BorderRadius = 5
        Me.LoadSettingsButton.BorderSize = 0
        Me.LoadSettingsButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LoadSettingsButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LoadSettingsButton.ForeColor = System.Drawing.Color.White
        Me.LoadSettingsButton.Icon = Nothing
        Me.LoadSettingsButton.IconToggled = False
        Me.LoadSettingsButton.Location = New System.Drawing.Point(1126, 10)
        Me.LoadSettingsButton.Margin = New System.Windows.Forms.Padding(4)
        Me.LoadSettingsButton.Name = "LoadSettingsButton"
        Me.LoadSettingsButton.Size = New System.Drawing.Size(135, 35)
        Me.LoadSettingsButton.TabIndex = 158
        Me.LoadSettingsButton.Text = "Load Settings"
        Me.LoadSettingsButton.ToggledIcon = Nothing
        '
        'WorkflowPanel
        '
        Me.WorkflowPanel.BackColor = System.Drawing.Color.Transparent
        Me.WorkflowPanel.BorderColor = System.Drawing.Color.LightGray
        Me.WorkflowPanel.BorderSides = System.Windows.Forms.Border3DSide.Right
        Me.WorkflowPanel.BorderThickness = 1
        Me.WorkflowPanel.Controls.Add(Me.ImportTimestampButton)
        Me.WorkflowPanel.Controls.Add(Me.RenewLicenceLabel)
        Me.WorkflowPanel.Controls.Add(Me.ActivationLabel)
        Me.WorkflowPanel.Controls.Add(Me.ImportLogButton)
        Me.WorkflowPanel.Controls.Add(Me.ImportBaseButton)
        Me.WorkflowPanel.Controls.Add(Me.ProcessButton)
        Me.WorkflowPanel.Controls.Add(Me.OpenImageFolderButton)
        Me.WorkflowPanel.Controls.Add(Me.photogrammetry_btn)
        Me.WorkflowPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.WorkflowPanel.Location = New System.Drawing.Point(0, 0)
        Me.WorkflowPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.WorkflowPanel.Name = "WorkflowPanel"
        Me.WorkflowPanel.Size = New System.Drawing.Size(274, 844)
        Me.WorkflowPanel.TabIndex = 157
        '
        'ImportTimestampButton
        '
        Me.ImportTimestampButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.ImportTimestampButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ImportTimestampButton.BorderColor = System.Drawing.Color.Black
        Me.ImportTimestampButton.BorderRadius = 5
        Me.ImportTimestampButton.BorderSize = 0
        Me.ImportTimestampButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ImportTimestampButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ImportTimestampButton.ForeColor = System.Drawing.Color.White
        Me.ImportTimestampButton.Icon = Nothing
        Me.ImportTimestampButton.IconToggled = False
        Me.ImportTimestampButton.Location = New System.Drawing.Point(13, 179)
        Me.ImportTimestampButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ImportTimestampButton.Name = "ImportTimestampButton"
        Me.ImportTimestampButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.ImportTimestampButton.Size = New System.Drawing.Size(248, 40)
        Me.ImportTimestampButton.TabIndex = 88
        Me.ImportTimestampButton.Text = "2. Import Timestamp File"
        Me.ImportTimestampButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ImportTimestampButton.ToggledIcon = CType(resources.GetObject("ImportTimestampButton.ToggledIcon"), System.Drawing.Image)
        '
        'RenewLicenceLabel
        '
        Me.RenewLicenceLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RenewLicenceLabel.BackColor = System.Drawing.Color.Transparent
        Me.RenewLicenceLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RenewLicenceLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RenewLicenceLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.RenewLicenceLabel.Location = New System.Drawing.Point(13, 785)
        Me.RenewLicenceLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.RenewLicenceLabel.Name = "RenewLicenceLabel"
        Me.RenewLicenceLabel.Size = New System.Drawing.Size(248, 26)
        Me.RenewLicenceLabel.TabIndex = 220
        Me.RenewLicenceLabel.Text = "Renew Licence"
        Me.RenewLicenceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RenewLicenceLabel.Visible = False
        '
        'ActivationLabel
        '
        Me.ActivationLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ActivationLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ActivationLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ActivationLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ActivationLabel.Location = New System.Drawing.Point(13, 809)
        Me.ActivationLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ActivationLabel.Name = "ActivationLabel"
        Me.ActivationLabel.Size = New System.Drawing.Size(248, 26)
        Me.ActivationLabel.TabIndex = 160
        Me.ActivationLabel.Text = "Activate Software"
        Me.ActivationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ImportLogButton
        '
        Me.ImportLogButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.ImportLogButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ImportLogButton.BorderColor = System.Drawing.Color.Black
        Me.ImportLogButton.BorderRadius = 5
        Me.ImportLogButton.BorderSize = 0
        Me.ImportLogButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ImportLogButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ImportLogButton.ForeColor = System.Drawing.Color.White
        Me.ImportLogButton.Icon = Nothing
        Me.ImportLogButton.IconToggled = False
        Me.ImportLogButton.Location = New System.Drawing.Point(13, 129)
        Me.ImportLogButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ImportLogButton.Name = "ImportLogButton"
        Me.ImportLogButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.ImportLogButton.Size = New System.Drawing.Size(248, 40)
        Me.ImportLogButton.TabIndex = 59
        Me.ImportLogButton.Text = "1. Import Drone Log File"
        Me.ImportLogButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ImportLogButton.ToggledIcon = CType(resources.GetObject("ImportLogButton.ToggledIcon"), System.Drawing.Image)
        '
        'ImportBaseButton
        '
        Me.ImportBaseButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.ImportBaseButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ImportBaseButton.BorderColor = System.Drawing.Color.Black
        Me.ImportBaseButton.BorderRadius = 5
        Me.ImportBaseButton.BorderSize = 0
        Me.ImportBaseButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ImportBaseButton.Enabled = False
        Me.ImportBaseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ImportBaseButton.ForeColor = System.Drawing.Color.White
        Me.ImportBaseButton.Icon = Nothing
        Me.ImportBaseButton.IconToggled = False
        Me.ImportBaseButton.Location = New System.Drawing.Point(13, 229)
        Me.ImportBaseButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ImportBaseButton.Name = "ImportBaseButton"
        Me.ImportBaseButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.ImportBaseButton.Size = New System.Drawing.Size(248, 40)
        Me.ImportBaseButton.TabIndex = 146
        Me.ImportBaseButton.Text = "3. Import Base Rinex File"
        Me.ImportBaseButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ImportBaseButton.ToggledIcon = CType(resources.GetObject("ImportBaseButton.ToggledIcon"), System.Drawing.Image)
        '
        'ProcessButton
        '
        Me.ProcessButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.ProcessButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ProcessButton.BorderColor = System.Drawing.Color.Black
        Me.ProcessButton.BorderRadius = 5
        Me.ProcessButton.BorderSize = 0
        Me.ProcessButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ProcessButton.Enabled = False
        Me.ProcessButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProcessButton.ForeColor = System.Drawing.Color.White
        Me.ProcessButton.Icon = Nothing
        Me.ProcessButton.IconToggled = False
        Me.ProcessButton.Location = New System.Drawing.Point(13, 279)
        Me.ProcessButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ProcessButton.Name = "ProcessButton"
        Me.ProcessButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.ProcessButton.Size = New System.Drawing.Size(248, 40)
        Me.ProcessButton.TabIndex = 71
        Me.ProcessButton.Tag = "0"
        Me.ProcessButton.Text = "4. Process GPS Data"
        Me.ProcessButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ProcessButton.ToggledIcon = CType(resources.GetObject("ProcessButton.ToggledIcon"), System.Drawing.Image)
        '
        'OpenImageFolderButton
        '
        Me.OpenImageFolderButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.OpenImageFolderButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.OpenImageFolderButton.BorderColor = System.Drawing.Color.Black
        Me.OpenImageFolderButton.BorderRadius = 5
        Me.OpenImageFolderButton.BorderSize = 0
        Me.OpenImageFolderButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OpenImageFolderButton.Enabled = False
        Me.OpenImageFolderButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OpenImageFolderButton.ForeColor = System.Drawing.Color.White
        Me.OpenImageFolderButton.Icon = Nothing
        Me.OpenImageFolderButton.IconToggled = False
        Me.OpenImageFolderButton.Location = New System.Drawing.Point(13, 329)
        Me.OpenImageFolderButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OpenImageFolderButton.Name = "OpenImageFolderButton"
        Me.OpenImageFolderButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.OpenImageFolderButton.Size = New System.Drawing.Size(248, 40)
        Me.OpenImageFolderButton.TabIndex = 133
        Me.OpenImageFolderButton.Text = "5. Open Image Folder"
        Me.OpenImageFolderButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OpenImageFolderButton.ToggledIcon = CType(resources.GetObject("OpenImageFolderButton.ToggledIcon"), System.Drawing.Image)
        '
        'photogrammetry_btn
        '
        Me.photogrammetry_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.photogrammetry_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.photogrammetry_btn.ForeColor = System.Drawing.Color.White
        Me.photogrammetry_btn.Location = New System.Drawing.Point(13, 426)
        Me.photogrammetry_btn.Name = "photogrammetry_btn"
        Me.photogrammetry_btn.Size = New System.Drawing.Size(248, 40)
        Me.photogrammetry_btn.Text = "6. Photogrammetry"
        Me.photogrammetry_btn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'InfoPanel
        '
        Me.InfoPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InfoPanel.AutoSize = True
        Me.InfoPanel.BackColor = System.Drawing.Color.Transparent
        Me.InfoPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.InfoPanel.BorderColor = System.Drawing.Color.LightGray
        Me.InfoPanel.BorderSides = System.Windows.Forms.Border3DSide.Left
        Me.InfoPanel.BorderThickness = 1
        Me.InfoPanel.Controls.Add(Me.status_lbl)
        Me.InfoPanel.Controls.Add(Me.BaseFilePathLabel)
        Me.InfoPanel.Controls.Add(Me.Label7)
        Me.InfoPanel.Controls.Add(Me.DroneLogPathLabel)
        Me.InfoPanel.Controls.Add(Me.Label1)
        Me.InfoPanel.Controls.Add(Me.Label19)
        Me.InfoPanel.Controls.Add(Me.Label3)
        Me.InfoPanel.Controls.Add(Me.events_label)
        Me.InfoPanel.Controls.Add(Me.base_time_labl)
        Me.InfoPanel.Controls.Add(Me.ShutterDelay)
        Me.InfoPanel.Controls.Add(Me.Label4)
        Me.InfoPanel.Controls.Add(Me.time_label_gps)
        Me.InfoPanel.Controls.Add(Me.MaskAngle)
        Me.InfoPanel.Controls.Add(Me.BaselineDistanceWarningLabel)
        Me.InfoPanel.Controls.Add(Me.BaselineDistanceDescriptionLabel)
        Me.InfoPanel.Controls.Add(Me.BaselineDistanceLabel)
        Me.InfoPanel.Location = New System.Drawing.Point(1106, 52)
        Me.InfoPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.InfoPanel.Name = "InfoPanel"
        Me.InfoPanel.Size = New System.Drawing.Size(439, 863)
        Me.InfoPanel.TabIndex = 123
        '
        'status_lbl
        '
        Me.status_lbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.status_lbl.BackColor = System.Drawing.Color.Transparent
        Me.status_lbl.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.status_lbl.ForeColor = System.Drawing.Color.DimGray
        Me.status_lbl.Location = New System.Drawing.Point(15, 592)
        Me.status_lbl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.status_lbl.Name = "status_lbl"
        Me.status_lbl.Size = New System.Drawing.Size(226, 24)
        Me.status_lbl.TabIndex = 162
        '
        'BaseFilePathLabel
        '
        Me.BaseFilePathLabel.AutoEllipsis = True
        Me.BaseFilePathLabel.BackColor = System.Drawing.Color.Transparent
        Me.BaseFilePathLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BaseFilePathLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.BaseFilePathLabel.Location = New System.Drawing.Point(14, 279)
        Me.BaseFilePathLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.BaseFilePathLabel.Name = "BaseFilePathLabel"
        Me.BaseFilePathLabel.Padding = New System.Windows.Forms.Padding(3)
        Me.BaseFilePathLabel.Size = New System.Drawing.Size(405, 24)
        Me.BaseFilePathLabel.TabIndex = 157
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Teal
        Me.Label7.Location = New System.Drawing.Point(14, 258)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(177, 24)
        Me.Label7.TabIndex = 156
        Me.Label7.Text = "Base Rinex file :"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DroneLogPathLabel
        '
        Me.DroneLogPathLabel.AutoEllipsis = True
        Me.DroneLogPathLabel.BackColor = System.Drawing.Color.Transparent
        Me.DroneLogPathLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DroneLogPathLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.DroneLogPathLabel.Location = New System.Drawing.Point(14, 92)
        Me.DroneLogPathLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.DroneLogPathLabel.Name = "DroneLogPathLabel"
        Me.DroneLogPathLabel.Padding = New System.Windows.Forms.Padding(3)
        Me.DroneLogPathLabel.Size = New System.Drawing.Size(405, 25)
        Me.DroneLogPathLabel.TabIndex = 155
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Teal
        Me.Label1.Location = New System.Drawing.Point(14, 71)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(180, 24)
        Me.Label1.TabIndex = 154
        Me.Label1.Text = "Drone log file :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label19
        '
        Me.Label19.BackColor = System.Drawing.Color.Transparent
        Me.Label19.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.ForeColor = System.Drawing.Color.Teal
        Me.Label19.Location = New System.Drawing.Point(14, 322)
        Me.Label19.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(206, 24)
        Me.Label19.TabIndex = 97
        Me.Label19.Text = "Base start/stop (Local Time) :"
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Teal
        Me.Label3.Location = New System.Drawing.Point(14, 199)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(188, 24)
        Me.Label3.TabIndex = 96
        Me.Label3.Text = "Recorded camera events :"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'events_label
        '
        Me.events_label.BackColor = System.Drawing.Color.Transparent
        Me.events_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.events_label.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.events_label.Location = New System.Drawing.Point(14, 225)
        Me.events_label.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.events_label.Name = "events_label"
        Me.events_label.Size = New System.Drawing.Size(361, 24)
        Me.events_label.TabIndex = 93
        '
        'base_time_labl
        '
        Me.base_time_labl.BackColor = System.Drawing.Color.Transparent
        Me.base_time_labl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.base_time_labl.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.base_time_labl.Location = New System.Drawing.Point(14, 348)
        Me.base_time_labl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.base_time_labl.Name = "base_time_labl"
        Me.base_time_labl.Size = New System.Drawing.Size(360, 24)
        Me.base_time_labl.TabIndex = 98
        '
        'ShutterDelay
        '
        Me.ShutterDelay.Location = New System.Drawing.Point(50, 701)
        Me.ShutterDelay.Margin = New System.Windows.Forms.Padding(4)
        Me.ShutterDelay.Name = "ShutterDelay"
        Me.ShutterDelay.Size = New System.Drawing.Size(96, 20)
        Me.ShutterDelay.TabIndex = 153
        Me.ShutterDelay.Text = "12"
        Me.ShutterDelay.Visible = False
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Teal
        Me.Label4.Location = New System.Drawing.Point(14, 135)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(237, 24)
        Me.Label4.TabIndex = 95
        Me.Label4.Text = "Mission start/stop (Local Time) :"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'time_label_gps
        '
        Me.time_label_gps.BackColor = System.Drawing.Color.Transparent
        Me.time_label_gps.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.time_label_gps.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.time_label_gps.Location = New System.Drawing.Point(14, 161)
        Me.time_label_gps.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.time_label_gps.Name = "time_label_gps"
        Me.time_label_gps.Size = New System.Drawing.Size(371, 24)
        Me.time_label_gps.TabIndex = 92
        '
        'MaskAngle
        '
        Me.MaskAngle.FormattingEnabled = True
        Me.MaskAngle.Location = New System.Drawing.Point(50, 734)
        Me.MaskAngle.Margin = New System.Windows.Forms.Padding(4)
        Me.MaskAngle.Name = "MaskAngle"
        Me.MaskAngle.Size = New System.Drawing.Size(68, 21)
        Me.MaskAngle.TabIndex = 151
        Me.MaskAngle.Text = "15"
        Me.MaskAngle.Visible = False
        '
        'BaselineDistanceWarningLabel
        '
        Me.BaselineDistanceWarningLabel.AutoSize = True
        Me.BaselineDistanceWarningLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.BaselineDistanceWarningLabel.ForeColor = System.Drawing.Color.DarkOrange
        Me.BaselineDistanceWarningLabel.Location = New System.Drawing.Point(14, 430)
        Me.BaselineDistanceWarningLabel.Name = "BaselineDistanceWarningLabel"
        Me.BaselineDistanceWarningLabel.Size = New System.Drawing.Size(253, 13)
        Me.BaselineDistanceWarningLabel.TabIndex = 223
        Me.BaselineDistanceWarningLabel.Text = "Warning: Long baseline – accuracy may be reduced"
        Me.BaselineDistanceWarningLabel.Visible = False
        '
        'BaselineDistanceDescriptionLabel
        '
        Me.BaselineDistanceDescriptionLabel.AutoEllipsis = True
        Me.BaselineDistanceDescriptionLabel.BackColor = System.Drawing.Color.Transparent
        Me.BaselineDistanceDescriptionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BaselineDistanceDescriptionLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.BaselineDistanceDescriptionLabel.Location = New System.Drawing.Point(14, 406)
        Me.BaselineDistanceDescriptionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.BaselineDistanceDescriptionLabel.Name = "BaselineDistanceDescriptionLabel"
        Me.BaselineDistanceDescriptionLabel.Padding = New System.Windows.Forms.Padding(3)
        Me.BaselineDistanceDescriptionLabel.Size = New System.Drawing.Size(405, 24)
        Me.BaselineDistanceDescriptionLabel.TabIndex = 222
        '
        'BaselineDistanceLabel
        '
        Me.BaselineDistanceLabel.BackColor = System.Drawing.Color.Transparent
        Me.BaselineDistanceLabel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BaselineDistanceLabel.ForeColor = System.Drawing.Color.Teal
        Me.BaselineDistanceLabel.Location = New System.Drawing.Point(14, 385)
        Me.BaselineDistanceLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.BaselineDistanceLabel.Name = "BaselineDistanceLabel"
        Me.BaselineDistanceLabel.Size = New System.Drawing.Size(177, 24)
        Me.BaselineDistanceLabel.TabIndex = 221
        Me.BaselineDistanceLabel.Text = "Baseline distance :"
        Me.BaselineDistanceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'VisualMapControl
        '
        Me.VisualMapControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VisualMapControl.BackColor = System.Drawing.Color.White
        Me.VisualMapControl.Location = New System.Drawing.Point(275, 53)
        Me.VisualMapControl.Margin = New System.Windows.Forms.Padding(4)
        Me.VisualMapControl.MinimumSize = New System.Drawing.Size(125, 125)
        Me.VisualMapControl.Name = "VisualMapControl"
        Me.VisualMapControl.Size = New System.Drawing.Size(833, 589)
        Me.VisualMapControl.TabIndex = 209
        '
        'TopPanel
        '
        Me.TopPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TopPanel.BackColor = System.Drawing.Color.Transparent
        Me.TopPanel.BorderColor = System.Drawing.Color.LightGray
        Me.TopPanel.BorderSides = System.Windows.Forms.Border3DSide.Bottom
        Me.TopPanel.BorderThickness = 1
        Me.TopPanel.Location = New System.Drawing.Point(275, 0)
        Me.TopPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(1269, 52)
        Me.TopPanel.TabIndex = 156
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1540, 844)
        Me.Controls.Add(Me.UpdateAvailableRoundedButton)
        Me.Controls.Add(Me.PreferencesButton)
        Me.Controls.Add(Me.ObsIntervalWarningLabel)
        Me.Controls.Add(Me.MissionDurationWarningLabel)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ppp_ProgressBar)
        Me.Controls.Add(Me.view_graph)
        Me.Controls.Add(Me.HelpCentreButton)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.cmdtext)
        Me.Controls.Add(Me.SaveSettingsButton)
        Me.Controls.Add(Me.TimeOverlapGraphPanel)
        Me.Controls.Add(Me.LoadSettingsButton)
        Me.Controls.Add(Me.PictureBox5)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Fixed15StatLabel)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.AutonomousStatLabel)
        Me.Controls.Add(Me.FloatStatLabel)
        Me.Controls.Add(Me.WorkflowLabel)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Fixed03StatLabel)
        Me.Controls.Add(Me.model_label)
        Me.Controls.Add(Me.TroubleshootResultsLinkLabel)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.AircraftLog)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.Undo_point)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.Insert)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.status)
        Me.Controls.Add(Me.ProcessingPictureBox)
        Me.Controls.Add(Me.total_events_lbl)
        Me.Controls.Add(Me.WorkflowPanel)
        Me.Controls.Add(Me.InfoPanel)
        Me.Controls.Add(Me.VisualMapControl)
        Me.Controls.Add(Me.TopPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZaldeLin UAV Post Processing Software"
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProcessingPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TimeOverlapGraphPanel.ResumeLayout(False)
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataOverlapGraph, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WorkflowPanel.ResumeLayout(False)
        Me.InfoPanel.ResumeLayout(False)
        Me.InfoPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub


End Class
