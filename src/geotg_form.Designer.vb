<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class geotg_form
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim ChartArea3 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series5 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Series6 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(geotg_form))
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ShutterDelay = New System.Windows.Forms.TextBox()
        Me.MaskAngle = New System.Windows.Forms.ComboBox()
        Me.imu_panel = New System.Windows.Forms.Panel()
        Me.IMU_Button = New PhotoPPK.RoundedButton()
        Me.imu_info = New System.Windows.Forms.PictureBox()
        Me.mapper_info = New System.Windows.Forms.PictureBox()
        Me.geotag_info = New System.Windows.Forms.PictureBox()
        Me.chkpoints_info = New System.Windows.Forms.PictureBox()
        Me.csv_info = New System.Windows.Forms.PictureBox()
        Me.reproj_info = New System.Windows.Forms.PictureBox()
        Me.geotag_label = New System.Windows.Forms.Label()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.Label64 = New System.Windows.Forms.Label()
        Me.Label63 = New System.Windows.Forms.Label()
        Me.Label62 = New System.Windows.Forms.Label()
        Me.Label54 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.warning2 = New System.Windows.Forms.Label()
        Me.warning = New System.Windows.Forms.Label()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Button1 = New PhotoPPK.RoundedButton()
        Me.SortGridView = New System.Windows.Forms.DataGridView()
        Me.geotag_lbl2 = New System.Windows.Forms.Label()
        Me.imu_pnl = New PhotoPPK.ImuOverlapPanel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Chart2 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Accuracy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.export_to_kml_btn = New PhotoPPK.RoundedButton()
        Me.reproject_btn = New PhotoPPK.RoundedButton()
        Me.exportgroundphotos = New PhotoPPK.RoundedButton()
        Me.export = New PhotoPPK.RoundedButton()
        Me.geotag = New PhotoPPK.RoundedButton()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.PictureBox8 = New System.Windows.Forms.PictureBox()
        Me.imu_panel.SuspendLayout()
        CType(Me.imu_info, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.mapper_info, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.geotag_info, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkpoints_info, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.csv_info, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.reproj_info, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.SortGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.imu_pnl.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox8, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(885, 546)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(156, 18)
        Me.Label5.TabIndex = 182
        Me.Label5.Text = "Elevation Mask Angle(degree):"
        Me.Label5.Visible = False
        '
        'ShutterDelay
        '
        Me.ShutterDelay.Location = New System.Drawing.Point(1108, 543)
        Me.ShutterDelay.Name = "ShutterDelay"
        Me.ShutterDelay.Size = New System.Drawing.Size(78, 20)
        Me.ShutterDelay.TabIndex = 183
        Me.ShutterDelay.Text = "12"
        Me.ShutterDelay.Visible = False
        '
        'MaskAngle
        '
        Me.MaskAngle.FormattingEnabled = True
        Me.MaskAngle.Location = New System.Drawing.Point(1047, 543)
        Me.MaskAngle.Name = "MaskAngle"
        Me.MaskAngle.Size = New System.Drawing.Size(55, 21)
        Me.MaskAngle.TabIndex = 181
        Me.MaskAngle.Text = "15"
        Me.MaskAngle.Visible = False
        '
        'imu_panel
        '
        Me.imu_panel.Controls.Add(Me.IMU_Button)
        Me.imu_panel.Controls.Add(Me.imu_info)
        Me.imu_panel.Location = New System.Drawing.Point(483, 411)
        Me.imu_panel.Name = "imu_panel"
        Me.imu_panel.Size = New System.Drawing.Size(227, 43)
        Me.imu_panel.TabIndex = 180
        Me.imu_panel.Visible = False
        '
        'IMU_Button
        '
        Me.IMU_Button.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.IMU_Button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.IMU_Button.BorderColor = System.Drawing.Color.Black
        Me.IMU_Button.BorderRadius = 5
        Me.IMU_Button.BorderSize = 0
        Me.IMU_Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.IMU_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.IMU_Button.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.IMU_Button.Icon = Nothing
        Me.IMU_Button.IconToggled = False
        Me.IMU_Button.Location = New System.Drawing.Point(8, 8)
        Me.IMU_Button.Name = "IMU_Button"
        Me.IMU_Button.Size = New System.Drawing.Size(153, 32)
        Me.IMU_Button.TabIndex = 115
        Me.IMU_Button.Tag = "0"
        Me.IMU_Button.Text = "Import IMU Data"
        Me.IMU_Button.ToggledIcon = Nothing
        '
        'imu_info
        '
        Me.imu_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imu_info.Image = My.Resources.Resources.i
        Me.imu_info.Location = New System.Drawing.Point(167, 15)
        Me.imu_info.Name = "imu_info"
        Me.imu_info.Size = New System.Drawing.Size(20, 19)
        Me.imu_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imu_info.TabIndex = 143
        Me.imu_info.TabStop = False
        '
        'mapper_info
        '
        Me.mapper_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.mapper_info.Image = My.Resources.Resources.i
        Me.mapper_info.Location = New System.Drawing.Point(468, 379)
        Me.mapper_info.Name = "mapper_info"
        Me.mapper_info.Size = New System.Drawing.Size(20, 19)
        Me.mapper_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.mapper_info.TabIndex = 178
        Me.mapper_info.TabStop = False
        '
        'geotag_info
        '
        Me.geotag_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.geotag_info.Image = My.Resources.Resources.i
        Me.geotag_info.Location = New System.Drawing.Point(468, 308)
        Me.geotag_info.Name = "geotag_info"
        Me.geotag_info.Size = New System.Drawing.Size(20, 19)
        Me.geotag_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.geotag_info.TabIndex = 177
        Me.geotag_info.TabStop = False
        '
        'chkpoints_info
        '
        Me.chkpoints_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkpoints_info.Image = My.Resources.Resources.i
        Me.chkpoints_info.Location = New System.Drawing.Point(468, 159)
        Me.chkpoints_info.Name = "chkpoints_info"
        Me.chkpoints_info.Size = New System.Drawing.Size(20, 19)
        Me.chkpoints_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.chkpoints_info.TabIndex = 176
        Me.chkpoints_info.TabStop = False
        '
        'csv_info
        '
        Me.csv_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.csv_info.Image = My.Resources.Resources.i
        Me.csv_info.Location = New System.Drawing.Point(468, 234)
        Me.csv_info.Name = "csv_info"
        Me.csv_info.Size = New System.Drawing.Size(20, 19)
        Me.csv_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.csv_info.TabIndex = 175
        Me.csv_info.TabStop = False
        '
        'reproj_info
        '
        Me.reproj_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.reproj_info.Image = My.Resources.Resources.i
        Me.reproj_info.Location = New System.Drawing.Point(468, 91)
        Me.reproj_info.Name = "reproj_info"
        Me.reproj_info.Size = New System.Drawing.Size(20, 19)
        Me.reproj_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.reproj_info.TabIndex = 174
        Me.reproj_info.TabStop = False
        '
        'geotag_label
        '
        Me.geotag_label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.geotag_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.geotag_label.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.geotag_label.Location = New System.Drawing.Point(502, 59)
        Me.geotag_label.Name = "geotag_label"
        Me.geotag_label.Size = New System.Drawing.Size(514, 19)
        Me.geotag_label.TabIndex = 173
        '
        'Label65
        '
        Me.Label65.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label65.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label65.Location = New System.Drawing.Point(42, 346)
        Me.Label65.Name = "Label65"
        Me.Label65.Size = New System.Drawing.Size(409, 10)
        Me.Label65.TabIndex = 172
        Me.Label65.Text = "-----------------------------------------------------------------------------------------------------------------------------"
        '
        'Label64
        '
        Me.Label64.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label64.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label64.Location = New System.Drawing.Point(42, 272)
        Me.Label64.Name = "Label64"
        Me.Label64.Size = New System.Drawing.Size(409, 17)
        Me.Label64.TabIndex = 171
        Me.Label64.Text = "-----------------------------------------------------------------------------------------------------------------------------------------------------"
        '
        'Label63
        '
        Me.Label63.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label63.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label63.Location = New System.Drawing.Point(42, 197)
        Me.Label63.Name = "Label63"
        Me.Label63.Size = New System.Drawing.Size(409, 17)
        Me.Label63.TabIndex = 170
        Me.Label63.Text = "-----------------------------------------------------------------------------------------------------------------------------------------------------"
        '
        'Label62
        '
        Me.Label62.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label62.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label62.Location = New System.Drawing.Point(42, 124)
        Me.Label62.Name = "Label62"
        Me.Label62.Size = New System.Drawing.Size(409, 17)
        Me.Label62.TabIndex = 169
        Me.Label62.Text = "-----------------------------------------------------------------------------------------------------------------------------------------------------"
        '
        'Label54
        '
        Me.Label54.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label54.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label54.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label54.Location = New System.Drawing.Point(210, 380)
        Me.Label54.Name = "Label54"
        Me.Label54.Size = New System.Drawing.Size(258, 19)
        Me.Label54.TabIndex = 167
        Me.Label54.Text = "Export camera coordinates to a KML file"
        '
        'Label17
        '
        Me.Label17.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label17.Location = New System.Drawing.Point(210, 310)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(239, 19)
        Me.Label17.TabIndex = 166
        Me.Label17.Text = "Write coordinates to the image headers"
        '
        'Label38
        '
        Me.Label38.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label38.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label38.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label38.Location = New System.Drawing.Point(210, 161)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(217, 19)
        Me.Label38.TabIndex = 165
        Me.Label38.Text = "Export selected ground target coordinates"
        '
        'Label36
        '
        Me.Label36.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label36.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label36.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label36.Location = New System.Drawing.Point(210, 236)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(268, 19)
        Me.Label36.TabIndex = 164
        Me.Label36.Text = "Export camera coordinates to a comma seperated file "
        '
        'Label35
        '
        Me.Label35.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label35.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label35.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label35.Location = New System.Drawing.Point(210, 92)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(247, 19)
        Me.Label35.TabIndex = 163
        Me.Label35.Text = "Re-project coordinates, change the geoid model"
        '
        'warning2
        '
        Me.warning2.AutoSize = True
        Me.warning2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!)
        Me.warning2.ForeColor = System.Drawing.Color.DarkRed
        Me.warning2.Location = New System.Drawing.Point(977, 414)
        Me.warning2.Name = "warning2"
        Me.warning2.Size = New System.Drawing.Size(0, 24)
        Me.warning2.TabIndex = 159
        '
        'warning
        '
        Me.warning.AutoSize = True
        Me.warning.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!)
        Me.warning.ForeColor = System.Drawing.Color.DarkRed
        Me.warning.Location = New System.Drawing.Point(964, 424)
        Me.warning.Name = "warning"
        Me.warning.Size = New System.Drawing.Size(0, 24)
        Me.warning.TabIndex = 158
        '
        'Label32
        '
        Me.Label32.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold)
        Me.Label32.ForeColor = System.Drawing.Color.White
        Me.Label32.Location = New System.Drawing.Point(468, 11)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(217, 20)
        Me.Label32.TabIndex = 185
        Me.Label32.Text = "Image Coordinates Table"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.DimGray
        Me.Panel1.Controls.Add(Me.Label32)
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1246, 41)
        Me.Panel1.TabIndex = 186
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.BorderColor = System.Drawing.Color.Black
        Me.Button1.BorderRadius = 5
        Me.Button1.BorderSize = 0
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Button1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Button1.Icon = Nothing
        Me.Button1.IconToggled = False
        Me.Button1.Location = New System.Drawing.Point(18, 4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(151, 32)
        Me.Button1.TabIndex = 184
        Me.Button1.Text = "<< Back to Processing"
        Me.Button1.ToggledIcon = Nothing
        '
        'SortGridView
        '
        Me.SortGridView.AllowUserToAddRows = False
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SortGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.SortGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SortGridView.DefaultCellStyle = DataGridViewCellStyle8
        Me.SortGridView.Location = New System.Drawing.Point(18, 425)
        Me.SortGridView.Name = "SortGridView"
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SortGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.SortGridView.Size = New System.Drawing.Size(128, 94)
        Me.SortGridView.TabIndex = 187
        Me.SortGridView.Visible = False
        '
        'geotag_lbl2
        '
        Me.geotag_lbl2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.geotag_lbl2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.geotag_lbl2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.geotag_lbl2.Location = New System.Drawing.Point(503, 89)
        Me.geotag_lbl2.Name = "geotag_lbl2"
        Me.geotag_lbl2.Size = New System.Drawing.Size(514, 19)
        Me.geotag_lbl2.TabIndex = 188
        '
        'imu_pnl
        '
        Me.imu_pnl.Controls.Add(Me.Label11)
        Me.imu_pnl.Controls.Add(Me.Label10)
        Me.imu_pnl.Controls.Add(Me.Label8)
        Me.imu_pnl.Controls.Add(Me.PictureBox4)
        Me.imu_pnl.Controls.Add(Me.PictureBox2)
        Me.imu_pnl.Controls.Add(Me.Chart2)
        Me.imu_pnl.Location = New System.Drawing.Point(845, 406)
        Me.imu_pnl.Name = "imu_pnl"
        Me.imu_pnl.Size = New System.Drawing.Size(314, 78)
        Me.imu_pnl.TabIndex = 189
        Me.imu_pnl.Visible = False
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Transparent
        Me.Label11.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Teal
        Me.Label11.Location = New System.Drawing.Point(58, 2)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(162, 18)
        Me.Label11.TabIndex = 171
        Me.Label11.Text = "IMU data overlap with PPK data"
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.DimGray
        Me.Label10.Location = New System.Drawing.Point(239, 18)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(30, 17)
        Me.Label10.TabIndex = 174
        Me.Label10.Text = "PPK:"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.Transparent
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.DimGray
        Me.Label8.Location = New System.Drawing.Point(240, 35)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(30, 36)
        Me.Label8.TabIndex = 172
        Me.Label8.Text = "IMU:"
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = My.Resources.Resources.r
        Me.PictureBox4.Location = New System.Drawing.Point(276, 18)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(12, 14)
        Me.PictureBox4.TabIndex = 173
        Me.PictureBox4.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.b
        Me.PictureBox2.Location = New System.Drawing.Point(277, 37)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(12, 27)
        Me.PictureBox2.TabIndex = 170
        Me.PictureBox2.TabStop = False
        '
        'Chart2
        '
        Me.Chart2.BackColor = System.Drawing.Color.Transparent
        Me.Chart2.BorderlineColor = System.Drawing.Color.Transparent
        ChartArea3.BackColor = System.Drawing.Color.Transparent
        ChartArea3.BorderWidth = 0
        ChartArea3.Name = "ChartArea1"
        Me.Chart2.ChartAreas.Add(ChartArea3)
        Me.Chart2.Location = New System.Drawing.Point(2, 18)
        Me.Chart2.Name = "Chart2"
        Series5.ChartArea = "ChartArea1"
        Series5.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.FastLine
        Series5.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Series5.Name = "Series1"
        Series6.ChartArea = "ChartArea1"
        Series6.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.FastLine
        Series6.Color = System.Drawing.Color.Teal
        Series6.Name = "Series2"
        Me.Chart2.Series.Add(Series5)
        Me.Chart2.Series.Add(Series6)
        Me.Chart2.Size = New System.Drawing.Size(234, 62)
        Me.Chart2.TabIndex = 169
        Me.Chart2.Text = "Chart2"
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(177, 392)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(142, 78)
        Me.WebBrowser1.TabIndex = 190
        Me.WebBrowser1.Visible = False
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.DataGridView2.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView2.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column6, Me.Column3, Me.Column4, Me.Column5, Me.Accuracy, Me.Column9, Me.Column10, Me.Column12, Me.Column11})
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView2.DefaultCellStyle = DataGridViewCellStyle11
        Me.DataGridView2.Location = New System.Drawing.Point(505, 127)
        Me.DataGridView2.Name = "DataGridView2"
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView2.RowHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.DataGridView2.Size = New System.Drawing.Size(703, 271)
        Me.DataGridView2.TabIndex = 154
        '
        'Column1
        '
        Me.Column1.HeaderText = "Image Name"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column2
        '
        Me.Column2.HeaderText = "Camera Date/Time"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'Column6
        '
        Me.Column6.HeaderText = "Exposure Time(Sec)"
        Me.Column6.Name = "Column6"
        Me.Column6.ReadOnly = True
        '
        'Column3
        '
        Me.Column3.HeaderText = "Lattitude"
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column4
        '
        Me.Column4.HeaderText = "Longitude"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        Me.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column5
        '
        Me.Column5.HeaderText = "Height"
        Me.Column5.Name = "Column5"
        Me.Column5.ReadOnly = True
        Me.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Accuracy
        '
        Me.Accuracy.HeaderText = "Accuracy"
        Me.Accuracy.Name = "Accuracy"
        Me.Accuracy.ReadOnly = True
        '
        'Column9
        '
        Me.Column9.FalseValue = "false"
        Me.Column9.HeaderText = "Ground Targets (Check Points)"
        Me.Column9.Name = "Column9"
        Me.Column9.TrueValue = "true"
        '
        'Column10
        '
        Me.Column10.HeaderText = "Yaw"
        Me.Column10.Name = "Column10"
        '
        'Column12
        '
        Me.Column12.HeaderText = "Pitch"
        Me.Column12.Name = "Column12"
        '
        'Column11
        '
        Me.Column11.HeaderText = "Roll"
        Me.Column11.Name = "Column11"
        '
        'export_to_kml_btn
        '
        Me.export_to_kml_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.export_to_kml_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.export_to_kml_btn.BorderColor = System.Drawing.Color.Black
        Me.export_to_kml_btn.BorderRadius = 5
        Me.export_to_kml_btn.BorderSize = 0
        Me.export_to_kml_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.export_to_kml_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.export_to_kml_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.export_to_kml_btn.Icon = Nothing
        Me.export_to_kml_btn.IconToggled = False
        Me.export_to_kml_btn.Location = New System.Drawing.Point(12, 369)
        Me.export_to_kml_btn.Name = "export_to_kml_btn"
        Me.export_to_kml_btn.Size = New System.Drawing.Size(192, 36)
        Me.export_to_kml_btn.TabIndex = 162
        Me.export_to_kml_btn.Text = "Export to KML"
        Me.export_to_kml_btn.ToggledIcon = Nothing
        '
        'reproject_btn
        '
        Me.reproject_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.reproject_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.reproject_btn.BorderColor = System.Drawing.Color.Black
        Me.reproject_btn.BorderRadius = 5
        Me.reproject_btn.BorderSize = 0
        Me.reproject_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.reproject_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.reproject_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.reproject_btn.Icon = Nothing
        Me.reproject_btn.IconToggled = False
        Me.reproject_btn.Location = New System.Drawing.Point(12, 80)
        Me.reproject_btn.Name = "reproject_btn"
        Me.reproject_btn.Size = New System.Drawing.Size(192, 36)
        Me.reproject_btn.TabIndex = 161
        Me.reproject_btn.Text = "Change Projection"
        Me.reproject_btn.ToggledIcon = Nothing
        '
        'exportgroundphotos
        '
        Me.exportgroundphotos.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.exportgroundphotos.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.exportgroundphotos.BorderColor = System.Drawing.Color.Black
        Me.exportgroundphotos.BorderRadius = 5
        Me.exportgroundphotos.BorderSize = 0
        Me.exportgroundphotos.Cursor = System.Windows.Forms.Cursors.Hand
        Me.exportgroundphotos.Enabled = False
        Me.exportgroundphotos.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.exportgroundphotos.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.exportgroundphotos.Icon = Nothing
        Me.exportgroundphotos.IconToggled = False
        Me.exportgroundphotos.Location = New System.Drawing.Point(12, 150)
        Me.exportgroundphotos.Name = "exportgroundphotos"
        Me.exportgroundphotos.Size = New System.Drawing.Size(192, 36)
        Me.exportgroundphotos.TabIndex = 160
        Me.exportgroundphotos.Text = "Export Ground Target Coordinates"
        Me.exportgroundphotos.ToggledIcon = Nothing
        '
        'export
        '
        Me.export.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.export.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.export.BorderColor = System.Drawing.Color.Black
        Me.export.BorderRadius = 5
        Me.export.BorderSize = 0
        Me.export.Cursor = System.Windows.Forms.Cursors.Hand
        Me.export.Enabled = False
        Me.export.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.export.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.export.Icon = Nothing
        Me.export.IconToggled = False
        Me.export.Location = New System.Drawing.Point(12, 225)
        Me.export.Name = "export"
        Me.export.Size = New System.Drawing.Size(192, 36)
        Me.export.TabIndex = 156
        Me.export.Text = "Export Photo Coordinates"
        Me.export.ToggledIcon = Nothing
        '
        'geotag
        '
        Me.geotag.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.geotag.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.geotag.BorderColor = System.Drawing.Color.Black
        Me.geotag.BorderRadius = 5
        Me.geotag.BorderSize = 0
        Me.geotag.Cursor = System.Windows.Forms.Cursors.Hand
        Me.geotag.Enabled = False
        Me.geotag.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.geotag.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.geotag.Icon = Nothing
        Me.geotag.IconToggled = False
        Me.geotag.Location = New System.Drawing.Point(12, 298)
        Me.geotag.Name = "geotag"
        Me.geotag.Size = New System.Drawing.Size(192, 36)
        Me.geotag.TabIndex = 155
        Me.geotag.Text = "Geotag Photos"
        Me.geotag.ToggledIcon = Nothing
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(18, 419)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(431, 23)
        Me.ProgressBar1.TabIndex = 191
        Me.ProgressBar1.Visible = False
        '
        'PictureBox8
        '
        Me.PictureBox8.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox8.Image = CType(resources.GetObject("PictureBox8.Image"), System.Drawing.Image)
        Me.PictureBox8.Location = New System.Drawing.Point(687, 406)
        Me.PictureBox8.Name = "PictureBox8"
        Me.PictureBox8.Size = New System.Drawing.Size(320, 51)
        Me.PictureBox8.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox8.TabIndex = 179
        Me.PictureBox8.TabStop = False
        Me.PictureBox8.Visible = False
        '
        'geotg_form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1246, 465)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.DataGridView2)
        Me.Controls.Add(Me.PictureBox8)
        Me.Controls.Add(Me.warning2)
        Me.Controls.Add(Me.warning)
        Me.Controls.Add(Me.imu_panel)
        Me.Controls.Add(Me.imu_pnl)
        Me.Controls.Add(Me.geotag_lbl2)
        Me.Controls.Add(Me.SortGridView)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.ShutterDelay)
        Me.Controls.Add(Me.MaskAngle)
        Me.Controls.Add(Me.mapper_info)
        Me.Controls.Add(Me.geotag_info)
        Me.Controls.Add(Me.chkpoints_info)
        Me.Controls.Add(Me.csv_info)
        Me.Controls.Add(Me.reproj_info)
        Me.Controls.Add(Me.geotag_label)
        Me.Controls.Add(Me.Label65)
        Me.Controls.Add(Me.Label64)
        Me.Controls.Add(Me.Label63)
        Me.Controls.Add(Me.Label62)
        Me.Controls.Add(Me.Label54)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label38)
        Me.Controls.Add(Me.Label36)
        Me.Controls.Add(Me.Label35)
        Me.Controls.Add(Me.export_to_kml_btn)
        Me.Controls.Add(Me.reproject_btn)
        Me.Controls.Add(Me.exportgroundphotos)
        Me.Controls.Add(Me.export)
        Me.Controls.Add(Me.geotag)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "geotg_form"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Geotag Photos"
        Me.imu_panel.ResumeLayout(False)
        CType(Me.imu_info, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.mapper_info, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.geotag_info, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkpoints_info, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.csv_info, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.reproj_info, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.SortGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.imu_pnl.ResumeLayout(False)
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox8, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
