<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Base_station_frm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Base_station_frm))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.load_st_box = New System.Windows.Forms.CheckBox()
        Me.calculated_cs = New System.Windows.Forms.Label()
        Me.coord_label_base_station = New System.Windows.Forms.Label()
        Me.enter_base_coords_chk = New System.Windows.Forms.CheckBox()
        Me.DMS = New System.Windows.Forms.RadioButton()
        Me.dd = New System.Windows.Forms.RadioButton()
        Me.Label60 = New System.Windows.Forms.Label()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.BaseLog = New System.Windows.Forms.TextBox()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.Height_label = New System.Windows.Forms.Label()
        Me.coords_label = New System.Windows.Forms.Label()
        Me.rnx_hdr_projected = New System.Windows.Forms.CheckBox()
        Me.E_cs = New System.Windows.Forms.TextBox()
        Me.N_cs = New System.Windows.Forms.TextBox()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.BaseHeight = New System.Windows.Forms.TextBox()
        Me.H_cs = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog()
        Me.base_info = New System.Windows.Forms.PictureBox()
        Me.single_radio = New System.Windows.Forms.RadioButton()
        Me.rinex_radio = New System.Windows.Forms.RadioButton()
        Me.network_radio = New System.Windows.Forms.RadioButton()
        Me.Ellipsoid_radio = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.base_panel = New System.Windows.Forms.GroupBox()
        Me.ant_type = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.apc_text = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.j_rembox = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.juser_txt = New System.Windows.Forms.TextBox()
        Me.jpass_txt = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.net_box = New System.Windows.Forms.GroupBox()
        Me.sign_up = New System.Windows.Forms.LinkLabel()
        Me.remem_chk = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.net_usr = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Country_lst = New System.Windows.Forms.ListBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.net_pass = New System.Windows.Forms.TextBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.allday_api = New System.Windows.Forms.TextBox()
        Me.Allday_gridview = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.CorsLoadingLabel = New System.Windows.Forms.Label()
        Me.CorsCountLabel = New System.Windows.Forms.Label()
        Me.CorsLoadingPictureBox = New System.Windows.Forms.PictureBox()
        Me.SortGridView = New System.Windows.Forms.DataGridView()
        Me.CorsGridView = New System.Windows.Forms.DataGridView()
        Me.ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.latt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lng = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ht = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Int = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dst = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.prov = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.creditLbl = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Secret = New System.Windows.Forms.TextBox()
        Me.cID = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.connect_btn = New PhotoPPK.RoundedButton()
        Me.getcors_btn = New PhotoPPK.RoundedButton()
        Me.show_allday_lst = New PhotoPPK.RoundedButton()
        Me.download_allday = New PhotoPPK.RoundedButton()
        Me.Get_cors_btn = New PhotoPPK.RoundedButton()
        Me.get_vrs_btn = New PhotoPPK.RoundedButton()
        Me.ubx2rnx = New PhotoPPK.RoundedButton()
        Me.Button1 = New PhotoPPK.RoundedButton()
        Me.Ok_btn = New PhotoPPK.RoundedButton()
        Me.base_station_cs_change_button = New PhotoPPK.RoundedButton()
        Me.set_prjs_btn = New PhotoPPK.RoundedButton()
        Me.OpenBase = New PhotoPPK.RoundedButton()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.base_info, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.base_panel.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.net_box.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        CType(Me.Allday_gridview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        CType(Me.CorsLoadingPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SortGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CorsGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = My.Resources.Resources.prog
        Me.PictureBox1.Location = New System.Drawing.Point(506, 85)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(64, 51)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 148
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'load_st_box
        '
        Me.load_st_box.AutoSize = True
        Me.load_st_box.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.load_st_box.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.load_st_box.Location = New System.Drawing.Point(18, 100)
        Me.load_st_box.Name = "load_st_box"
        Me.load_st_box.Size = New System.Drawing.Size(241, 17)
        Me.load_st_box.TabIndex = 130
        Me.load_st_box.Text = "Load base station coordinates from setting file"
        Me.load_st_box.UseVisualStyleBackColor = True
        '
        'calculated_cs
        '
        Me.calculated_cs.AutoSize = True
        Me.calculated_cs.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.calculated_cs.Location = New System.Drawing.Point(249, 289)
        Me.calculated_cs.Name = "calculated_cs"
        Me.calculated_cs.Size = New System.Drawing.Size(0, 13)
        Me.calculated_cs.TabIndex = 129
        '
        'coord_label_base_station
        '
        Me.coord_label_base_station.AutoSize = True
        Me.coord_label_base_station.Cursor = System.Windows.Forms.Cursors.Default
        Me.coord_label_base_station.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.coord_label_base_station.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.coord_label_base_station.Location = New System.Drawing.Point(191, 54)
        Me.coord_label_base_station.Name = "coord_label_base_station"
        Me.coord_label_base_station.Size = New System.Drawing.Size(139, 13)
        Me.coord_label_base_station.TabIndex = 128
        Me.coord_label_base_station.Text = "(Coordinates are in WGS84)"
        Me.coord_label_base_station.Visible = False
        '
        'enter_base_coords_chk
        '
        Me.enter_base_coords_chk.AutoSize = True
        Me.enter_base_coords_chk.Checked = True
        Me.enter_base_coords_chk.CheckState = System.Windows.Forms.CheckState.Checked
        Me.enter_base_coords_chk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.enter_base_coords_chk.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.enter_base_coords_chk.Location = New System.Drawing.Point(18, 53)
        Me.enter_base_coords_chk.Name = "enter_base_coords_chk"
        Me.enter_base_coords_chk.Size = New System.Drawing.Size(168, 17)
        Me.enter_base_coords_chk.TabIndex = 127
        Me.enter_base_coords_chk.Text = "Type base station coordinates"
        Me.enter_base_coords_chk.UseVisualStyleBackColor = True
        '
        'DMS
        '
        Me.DMS.AutoSize = True
        Me.DMS.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.DMS.Location = New System.Drawing.Point(112, 128)
        Me.DMS.Name = "DMS"
        Me.DMS.Size = New System.Drawing.Size(178, 17)
        Me.DMS.TabIndex = 126
        Me.DMS.Text = "DMS (Degree Minutes Seconds)"
        Me.DMS.UseVisualStyleBackColor = True
        '
        'dd
        '
        Me.dd.AutoSize = True
        Me.dd.Checked = True
        Me.dd.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.dd.Location = New System.Drawing.Point(20, 127)
        Me.dd.Name = "dd"
        Me.dd.Size = New System.Drawing.Size(80, 17)
        Me.dd.TabIndex = 125
        Me.dd.TabStop = True
        Me.dd.Text = "DD.dddddd"
        Me.dd.UseVisualStyleBackColor = True
        '
        'Label60
        '
        Me.Label60.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label60.ForeColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(144, Byte), Integer))
        Me.Label60.Location = New System.Drawing.Point(13, 251)
        Me.Label60.Name = "Label60"
        Me.Label60.Size = New System.Drawing.Size(305, 21)
        Me.Label60.TabIndex = 124
        Me.Label60.Text = "From ground to the bottom of the antenna (ARP)"
        '
        'TextBox5
        '
        Me.TextBox5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.TextBox5.Location = New System.Drawing.Point(225, 170)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(40, 23)
        Me.TextBox5.TabIndex = 93
        '
        'BaseLog
        '
        Me.BaseLog.Enabled = False
        Me.BaseLog.Location = New System.Drawing.Point(18, 17)
        Me.BaseLog.Name = "BaseLog"
        Me.BaseLog.ReadOnly = True
        Me.BaseLog.Size = New System.Drawing.Size(446, 20)
        Me.BaseLog.TabIndex = 62
        '
        'TextBox6
        '
        Me.TextBox6.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.TextBox6.Location = New System.Drawing.Point(180, 170)
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(40, 23)
        Me.TextBox6.TabIndex = 92
        '
        'Label15
        '
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!)
        Me.Label15.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label15.Location = New System.Drawing.Point(12, 289)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(238, 12)
        Me.Label15.TabIndex = 7
        Me.Label15.Text = " Calculated Geographic Coordinates(WGS84):"
        Me.Label15.Visible = False
        '
        'TextBox3
        '
        Me.TextBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.TextBox3.Location = New System.Drawing.Point(112, 170)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(62, 23)
        Me.TextBox3.TabIndex = 91
        '
        'TextBox2
        '
        Me.TextBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.TextBox2.Location = New System.Drawing.Point(67, 170)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(38, 23)
        Me.TextBox2.TabIndex = 90
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.TextBox1.Location = New System.Drawing.Point(22, 170)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(38, 23)
        Me.TextBox1.TabIndex = 89
        '
        'TextBox4
        '
        Me.TextBox4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.TextBox4.Location = New System.Drawing.Point(270, 170)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(64, 23)
        Me.TextBox4.TabIndex = 94
        '
        'Height_label
        '
        Me.Height_label.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Height_label.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.Height_label.Location = New System.Drawing.Point(342, 193)
        Me.Height_label.Name = "Height_label"
        Me.Height_label.Size = New System.Drawing.Size(102, 18)
        Me.Height_label.TabIndex = 110
        '
        'coords_label
        '
        Me.coords_label.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.coords_label.ForeColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.coords_label.Location = New System.Drawing.Point(18, 195)
        Me.coords_label.Name = "coords_label"
        Me.coords_label.Size = New System.Drawing.Size(246, 17)
        Me.coords_label.TabIndex = 109
        '
        'rnx_hdr_projected
        '
        Me.rnx_hdr_projected.AutoSize = True
        Me.rnx_hdr_projected.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rnx_hdr_projected.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.rnx_hdr_projected.Location = New System.Drawing.Point(18, 76)
        Me.rnx_hdr_projected.Name = "rnx_hdr_projected"
        Me.rnx_hdr_projected.Size = New System.Drawing.Size(288, 17)
        Me.rnx_hdr_projected.TabIndex = 106
        Me.rnx_hdr_projected.Text = "Read base station coordinates from the rinex file header"
        Me.rnx_hdr_projected.UseVisualStyleBackColor = True
        '
        'E_cs
        '
        Me.E_cs.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.E_cs.Location = New System.Drawing.Point(180, 170)
        Me.E_cs.Name = "E_cs"
        Me.E_cs.Size = New System.Drawing.Size(151, 23)
        Me.E_cs.TabIndex = 0
        '
        'N_cs
        '
        Me.N_cs.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.N_cs.Location = New System.Drawing.Point(25, 170)
        Me.N_cs.Name = "N_cs"
        Me.N_cs.Size = New System.Drawing.Size(150, 23)
        Me.N_cs.TabIndex = 1
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = My.Resources.Resources.antenna_ht1
        Me.PictureBox5.Location = New System.Drawing.Point(300, 218)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(54, 53)
        Me.PictureBox5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox5.TabIndex = 105
        Me.PictureBox5.TabStop = False
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label7.Location = New System.Drawing.Point(14, 231)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(172, 20)
        Me.Label7.TabIndex = 103
        Me.Label7.Text = "Base Station Antenna Height (m)"
        '
        'BaseHeight
        '
        Me.BaseHeight.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.BaseHeight.Location = New System.Drawing.Point(198, 226)
        Me.BaseHeight.Name = "BaseHeight"
        Me.BaseHeight.Size = New System.Drawing.Size(68, 23)
        Me.BaseHeight.TabIndex = 104
        Me.BaseHeight.Text = "0"
        '
        'H_cs
        '
        Me.H_cs.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.H_cs.Location = New System.Drawing.Point(343, 170)
        Me.H_cs.Name = "H_cs"
        Me.H_cs.Size = New System.Drawing.Size(120, 23)
        Me.H_cs.TabIndex = 2
        '
        'Label10
        '
        Me.Label10.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label10.Location = New System.Drawing.Point(230, 152)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(66, 14)
        Me.Label10.TabIndex = 3
        Me.Label10.Text = "Longitude"
        '
        'Label14
        '
        Me.Label14.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label14.Location = New System.Drawing.Point(394, 153)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(46, 14)
        Me.Label14.TabIndex = 5
        Me.Label14.Text = "Height"
        '
        'Label11
        '
        Me.Label11.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label11.Location = New System.Drawing.Point(77, 152)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(50, 13)
        Me.Label11.TabIndex = 4
        Me.Label11.Text = "Latitude"
        '
        'OpenFileDialog2
        '
        Me.OpenFileDialog2.Multiselect = True
        '
        'base_info
        '
        Me.base_info.Cursor = System.Windows.Forms.Cursors.Hand
        Me.base_info.Image = My.Resources.Resources.i
        Me.base_info.Location = New System.Drawing.Point(90, 0)
        Me.base_info.Name = "base_info"
        Me.base_info.Size = New System.Drawing.Size(18, 14)
        Me.base_info.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.base_info.TabIndex = 145
        Me.base_info.TabStop = False
        Me.base_info.Visible = False
        '
        'single_radio
        '
        Me.single_radio.AutoSize = True
        Me.single_radio.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.single_radio.ForeColor = System.Drawing.Color.Gray
        Me.single_radio.Location = New System.Drawing.Point(345, 37)
        Me.single_radio.Name = "single_radio"
        Me.single_radio.Size = New System.Drawing.Size(235, 17)
        Me.single_radio.TabIndex = 144
        Me.single_radio.Text = "Standalone processing +-3m error     "
        Me.single_radio.UseVisualStyleBackColor = True
        '
        'rinex_radio
        '
        Me.rinex_radio.AutoSize = True
        Me.rinex_radio.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.rinex_radio.Checked = True
        Me.rinex_radio.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rinex_radio.ForeColor = System.Drawing.Color.White
        Me.rinex_radio.Location = New System.Drawing.Point(19, 37)
        Me.rinex_radio.Name = "rinex_radio"
        Me.rinex_radio.Size = New System.Drawing.Size(237, 17)
        Me.rinex_radio.TabIndex = 143
        Me.rinex_radio.TabStop = True
        Me.rinex_radio.Text = "Open Rinex File From Your Computer "
        Me.rinex_radio.UseVisualStyleBackColor = False
        '
        'network_radio
        '
        Me.network_radio.AutoSize = True
        Me.network_radio.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.network_radio.ForeColor = System.Drawing.Color.Gray
        Me.network_radio.Location = New System.Drawing.Point(19, 70)
        Me.network_radio.Name = "network_radio"
        Me.network_radio.Size = New System.Drawing.Size(323, 17)
        Me.network_radio.TabIndex = 148
        Me.network_radio.Text = "Online Correction (CORS Providers / No Local Base)"
        Me.network_radio.UseVisualStyleBackColor = True
        '
        'Ellipsoid_radio (height reference: Ellipsoid; state only)
        '
        Me.Ellipsoid_radio.Name = "Ellipsoid_radio"
        Me.Ellipsoid_radio.Text = "Ellipsoid"
        Me.Ellipsoid_radio.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.rinex_radio)
        Me.GroupBox1.Controls.Add(Me.single_radio)
        Me.GroupBox1.Controls.Add(Me.base_info)
        Me.GroupBox1.Controls.Add(Me.network_radio)
        Me.GroupBox1.ForeColor = System.Drawing.Color.DimGray
        Me.GroupBox1.Location = New System.Drawing.Point(12, 13)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(740, 98)
        Me.GroupBox1.TabIndex = 151
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select Options :      "
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(341, 67)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(333, 18)
        Me.Label1.TabIndex = 149
        Me.Label1.Text = "Downloading correction data, please wait..."
        Me.Label1.Visible = False
        '
        'base_panel
        '
        Me.base_panel.Controls.Add(Me.Ok_btn)
        Me.base_panel.Controls.Add(Me.base_station_cs_change_button)
        Me.base_panel.Controls.Add(Me.coord_label_base_station)
        Me.base_panel.Controls.Add(Me.ant_type)
        Me.base_panel.Controls.Add(Me.Label8)
        Me.base_panel.Controls.Add(Me.Label2)
        Me.base_panel.Controls.Add(Me.apc_text)
        Me.base_panel.Controls.Add(Me.PictureBox1)
        Me.base_panel.Controls.Add(Me.enter_base_coords_chk)
        Me.base_panel.Controls.Add(Me.set_prjs_btn)
        Me.base_panel.Controls.Add(Me.Label11)
        Me.base_panel.Controls.Add(Me.load_st_box)
        Me.base_panel.Controls.Add(Me.Label14)
        Me.base_panel.Controls.Add(Me.calculated_cs)
        Me.base_panel.Controls.Add(Me.Label10)
        Me.base_panel.Controls.Add(Me.H_cs)
        Me.base_panel.Controls.Add(Me.BaseHeight)
        Me.base_panel.Controls.Add(Me.DMS)
        Me.base_panel.Controls.Add(Me.Label7)
        Me.base_panel.Controls.Add(Me.dd)
        Me.base_panel.Controls.Add(Me.PictureBox5)
        Me.base_panel.Controls.Add(Me.Label60)
        Me.base_panel.Controls.Add(Me.N_cs)
        Me.base_panel.Controls.Add(Me.TextBox5)
        Me.base_panel.Controls.Add(Me.E_cs)
        Me.base_panel.Controls.Add(Me.BaseLog)
        Me.base_panel.Controls.Add(Me.rnx_hdr_projected)
        Me.base_panel.Controls.Add(Me.TextBox6)
        Me.base_panel.Controls.Add(Me.coords_label)
        Me.base_panel.Controls.Add(Me.Label15)
        Me.base_panel.Controls.Add(Me.OpenBase)
        Me.base_panel.Controls.Add(Me.TextBox3)
        Me.base_panel.Controls.Add(Me.Height_label)
        Me.base_panel.Controls.Add(Me.TextBox2)
        Me.base_panel.Controls.Add(Me.TextBox4)
        Me.base_panel.Controls.Add(Me.TextBox1)
        Me.base_panel.Location = New System.Drawing.Point(12, 131)
        Me.base_panel.Name = "base_panel"
        Me.base_panel.Size = New System.Drawing.Size(740, 370)
        Me.base_panel.TabIndex = 152
        Me.base_panel.TabStop = False
        '
        'ant_type
        '
        Me.ant_type.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ant_type.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ant_type.Location = New System.Drawing.Point(454, 225)
        Me.ant_type.Name = "ant_type"
        Me.ant_type.ReadOnly = True
        Me.ant_type.Size = New System.Drawing.Size(160, 23)
        Me.ant_type.TabIndex = 154
        Me.ant_type.Text = "Unknown"
        '
        'Label8
        '
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(144, Byte), Integer))
        Me.Label8.Location = New System.Drawing.Point(355, 226)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(125, 21)
        Me.Label8.TabIndex = 153
        Me.Label8.Text = "Antenna Type :"
        '
        'Label2
        '
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(144, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(354, 251)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(195, 21)
        Me.Label2.TabIndex = 152
        Me.Label2.Text = "Antenna Phase Center (APC)(m)"
        '
        'apc_text
        '
        Me.apc_text.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.apc_text.Location = New System.Drawing.Point(550, 249)
        Me.apc_text.Name = "apc_text"
        Me.apc_text.Size = New System.Drawing.Size(66, 23)
        Me.apc_text.TabIndex = 151
        Me.apc_text.Text = "0"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.ubx2rnx)
        Me.TabPage6.Controls.Add(Me.Button1)
        Me.TabPage6.Location = New System.Drawing.Point(4, 27)
        Me.TabPage6.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(733, 401)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Conversion Tools"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.Label16)
        Me.TabPage5.Controls.Add(Me.j_rembox)
        Me.TabPage5.Controls.Add(Me.Label12)
        Me.TabPage5.Controls.Add(Me.juser_txt)
        Me.TabPage5.Controls.Add(Me.jpass_txt)
        Me.TabPage5.Controls.Add(Me.Label13)
        Me.TabPage5.Controls.Add(Me.get_vrs_btn)
        Me.TabPage5.Location = New System.Drawing.Point(4, 27)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(733, 401)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "JAPAN VRS"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label16.Location = New System.Drawing.Point(158, 50)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(331, 18)
        Me.Label16.TabIndex = 160
        Me.Label16.Text = "This may take a few minutes, please wait..."
        Me.Label16.Visible = False
        '
        'j_rembox
        '
        Me.j_rembox.AutoSize = True
        Me.j_rembox.Checked = True
        Me.j_rembox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.j_rembox.Location = New System.Drawing.Point(227, 183)
        Me.j_rembox.Name = "j_rembox"
        Me.j_rembox.Size = New System.Drawing.Size(110, 19)
        Me.j_rembox.TabIndex = 159
        Me.j_rembox.Text = "Remember me"
        Me.j_rembox.UseVisualStyleBackColor = True
        Me.j_rembox.Visible = False
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.DimGray
        Me.Label12.Location = New System.Drawing.Point(142, 114)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(73, 15)
        Me.Label12.TabIndex = 158
        Me.Label12.Text = "User Name:"
        '
        'juser_txt
        '
        Me.juser_txt.Location = New System.Drawing.Point(227, 110)
        Me.juser_txt.Name = "juser_txt"
        Me.juser_txt.Size = New System.Drawing.Size(181, 21)
        Me.juser_txt.TabIndex = 157
        '
        'jpass_txt
        '
        Me.jpass_txt.Location = New System.Drawing.Point(227, 136)
        Me.jpass_txt.Name = "jpass_txt"
        Me.jpass_txt.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.jpass_txt.Size = New System.Drawing.Size(181, 21)
        Me.jpass_txt.TabIndex = 155
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.ForeColor = System.Drawing.Color.DimGray
        Me.Label13.Location = New System.Drawing.Point(145, 139)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(64, 15)
        Me.Label13.TabIndex = 156
        Me.Label13.Text = "Password:"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.net_box)
        Me.TabPage3.Location = New System.Drawing.Point(4, 27)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(733, 401)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "SmartNet (Worldwide)"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'net_box
        '
        Me.net_box.Controls.Add(Me.sign_up)
        Me.net_box.Controls.Add(Me.remem_chk)
        Me.net_box.Controls.Add(Me.Label6)
        Me.net_box.Controls.Add(Me.net_usr)
        Me.net_box.Controls.Add(Me.Label5)
        Me.net_box.Controls.Add(Me.Label4)
        Me.net_box.Controls.Add(Me.Country_lst)
        Me.net_box.Controls.Add(Me.Get_cors_btn)
        Me.net_box.Controls.Add(Me.Label3)
        Me.net_box.Controls.Add(Me.net_pass)
        Me.net_box.Controls.Add(Me.PictureBox3)
        Me.net_box.ForeColor = System.Drawing.Color.DimGray
        Me.net_box.Location = New System.Drawing.Point(6, 5)
        Me.net_box.Name = "net_box"
        Me.net_box.Size = New System.Drawing.Size(666, 379)
        Me.net_box.TabIndex = 152
        Me.net_box.TabStop = False
        '
        'sign_up
        '
        Me.sign_up.AutoSize = True
        Me.sign_up.Cursor = System.Windows.Forms.Cursors.Hand
        Me.sign_up.Location = New System.Drawing.Point(390, 286)
        Me.sign_up.Name = "sign_up"
        Me.sign_up.Size = New System.Drawing.Size(129, 15)
        Me.sign_up.TabIndex = 155
        Me.sign_up.TabStop = True
        Me.sign_up.Text = "Sign up for an account"
        Me.sign_up.Visible = False
        '
        'remem_chk
        '
        Me.remem_chk.AutoSize = True
        Me.remem_chk.Checked = True
        Me.remem_chk.CheckState = System.Windows.Forms.CheckState.Checked
        Me.remem_chk.Location = New System.Drawing.Point(394, 310)
        Me.remem_chk.Name = "remem_chk"
        Me.remem_chk.Size = New System.Drawing.Size(110, 19)
        Me.remem_chk.TabIndex = 154
        Me.remem_chk.Text = "Remember me"
        Me.remem_chk.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(97, 286)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(73, 15)
        Me.Label6.TabIndex = 153
        Me.Label6.Text = "User Name:"
        '
        'net_usr
        '
        Me.net_usr.Location = New System.Drawing.Point(176, 282)
        Me.net_usr.Name = "net_usr"
        Me.net_usr.Size = New System.Drawing.Size(198, 21)
        Me.net_usr.TabIndex = 152
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Location = New System.Drawing.Point(489, 10)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 15)
        Me.Label5.TabIndex = 151
        Me.Label5.Text = "Select Country:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(4, 10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(87, 15)
        Me.Label4.TabIndex = 150
        Me.Label4.Text = "Coverage Map"
        '
        'Country_lst
        '
        Me.Country_lst.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Country_lst.FormattingEnabled = True
        Me.Country_lst.ItemHeight = 15
        Me.Country_lst.Location = New System.Drawing.Point(492, 26)
        Me.Country_lst.Name = "Country_lst"
        Me.Country_lst.Size = New System.Drawing.Size(168, 225)
        Me.Country_lst.TabIndex = 149
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(100, 311)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 15)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Password:"
        '
        'net_pass
        '
        Me.net_pass.Location = New System.Drawing.Point(176, 308)
        Me.net_pass.Name = "net_pass"
        Me.net_pass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.net_pass.Size = New System.Drawing.Size(198, 21)
        Me.net_pass.TabIndex = 2
        '
        'PictureBox3
        '
        Me.PictureBox3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox3.Image = My.Resources.Resources.smartnet
        Me.PictureBox3.Location = New System.Drawing.Point(4, 26)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(481, 244)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox3.TabIndex = 0
        Me.PictureBox3.TabStop = False
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.show_allday_lst)
        Me.TabPage2.Controls.Add(Me.Label17)
        Me.TabPage2.Controls.Add(Me.allday_api)
        Me.TabPage2.Controls.Add(Me.Allday_gridview)
        Me.TabPage2.Controls.Add(Me.download_allday)
        Me.TabPage2.Location = New System.Drawing.Point(4, 27)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(733, 401)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "All Day RTK (Australia)"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(32, 16)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(148, 15)
        Me.Label17.TabIndex = 153
        Me.Label17.Text = "Enter your API access key:"
        '
        'allday_api
        '
        Me.allday_api.Location = New System.Drawing.Point(208, 13)
        Me.allday_api.Name = "allday_api"
        Me.allday_api.Size = New System.Drawing.Size(502, 21)
        Me.allday_api.TabIndex = 152
        '
        'Allday_gridview
        '
        Me.Allday_gridview.BackgroundColor = System.Drawing.Color.White
        Me.Allday_gridview.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Allday_gridview.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn5})
        Me.Allday_gridview.GridColor = System.Drawing.Color.Gainsboro
        Me.Allday_gridview.Location = New System.Drawing.Point(31, 78)
        Me.Allday_gridview.Name = "Allday_gridview"
        Me.Allday_gridview.RowHeadersWidth = 51
        Me.Allday_gridview.Size = New System.Drawing.Size(678, 282)
        Me.Allday_gridview.TabIndex = 150
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "Station Name"
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Width = 125
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Lat"
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Width = 125
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Long"
        Me.DataGridViewTextBoxColumn3.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.Width = 125
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "Height"
        Me.DataGridViewTextBoxColumn4.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.Width = 125
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.HeaderText = "Distance (km)"
        Me.DataGridViewTextBoxColumn5.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.Width = 125
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CorsLoadingLabel)
        Me.TabPage1.Controls.Add(Me.CorsCountLabel)
        Me.TabPage1.Controls.Add(Me.CorsLoadingPictureBox)
        Me.TabPage1.Controls.Add(Me.SortGridView)
        Me.TabPage1.Controls.Add(Me.CorsGridView)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.getcors_btn)
        Me.TabPage1.ForeColor = System.Drawing.Color.Black
        Me.TabPage1.Location = New System.Drawing.Point(4, 27)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(733, 401)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Public CORS"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CorsLoadingLabel
        '
        Me.CorsLoadingLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CorsLoadingLabel.AutoSize = True
        Me.CorsLoadingLabel.BackColor = System.Drawing.Color.White
        Me.CorsLoadingLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold)
        Me.CorsLoadingLabel.ForeColor = System.Drawing.Color.Coral
        Me.CorsLoadingLabel.Location = New System.Drawing.Point(218, 146)
        Me.CorsLoadingLabel.Name = "CorsLoadingLabel"
        Me.CorsLoadingLabel.Size = New System.Drawing.Size(314, 17)
        Me.CorsLoadingLabel.TabIndex = 196
        Me.CorsLoadingLabel.Text = "Updating operational CORS, please wait..." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.CorsLoadingLabel.Visible = False
        '
        'CorsCountLabel
        '
        Me.CorsCountLabel.AutoSize = True
        Me.CorsCountLabel.ForeColor = System.Drawing.Color.DimGray
        Me.CorsCountLabel.Location = New System.Drawing.Point(12, 370)
        Me.CorsCountLabel.Name = "CorsCountLabel"
        Me.CorsCountLabel.Size = New System.Drawing.Size(0, 15)
        Me.CorsCountLabel.TabIndex = 197
        Me.CorsCountLabel.Visible = False
        '
        'CorsLoadingPictureBox
        '
        Me.CorsLoadingPictureBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CorsLoadingPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.CorsLoadingPictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.CorsLoadingPictureBox.Image = My.Resources.Resources.prog
        Me.CorsLoadingPictureBox.Location = New System.Drawing.Point(344, 195)
        Me.CorsLoadingPictureBox.Name = "CorsLoadingPictureBox"
        Me.CorsLoadingPictureBox.Size = New System.Drawing.Size(45, 45)
        Me.CorsLoadingPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.CorsLoadingPictureBox.TabIndex = 195
        Me.CorsLoadingPictureBox.TabStop = False
        Me.CorsLoadingPictureBox.Visible = False
        '
        'SortGridView
        '
        Me.SortGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SortGridView.Location = New System.Drawing.Point(12, 342)
        Me.SortGridView.Name = "SortGridView"
        Me.SortGridView.RowHeadersWidth = 51
        Me.SortGridView.Size = New System.Drawing.Size(94, 53)
        Me.SortGridView.TabIndex = 7
        Me.SortGridView.Visible = False
        '
        'CorsGridView
        '
        Me.CorsGridView.AllowUserToAddRows = False
        Me.CorsGridView.AllowUserToDeleteRows = False
        Me.CorsGridView.BackgroundColor = System.Drawing.Color.White
        Me.CorsGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.CorsGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ID, Me.latt, Me.lng, Me.ht, Me.Int, Me.dst, Me.prov})
        Me.CorsGridView.GridColor = System.Drawing.Color.Gainsboro
        Me.CorsGridView.Location = New System.Drawing.Point(9, 47)
        Me.CorsGridView.MultiSelect = False
        Me.CorsGridView.Name = "CorsGridView"
        Me.CorsGridView.ReadOnly = True
        Me.CorsGridView.RowHeadersWidth = 51
        Me.CorsGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.CorsGridView.Size = New System.Drawing.Size(718, 294)
        Me.CorsGridView.TabIndex = 6
        '
        'ID
        '
        Me.ID.DataPropertyName = "StationCode"
        Me.ID.HeaderText = "Station Code"
        Me.ID.MinimumWidth = 6
        Me.ID.Name = "ID"
        Me.ID.ReadOnly = True
        Me.ID.Width = 125
        '
        'latt
        '
        Me.latt.HeaderText = "Column1"
        Me.latt.MinimumWidth = 6
        Me.latt.Name = "latt"
        Me.latt.ReadOnly = True
        Me.latt.Width = 125
        '
        'lng
        '
        Me.lng.HeaderText = "Column2"
        Me.lng.MinimumWidth = 6
        Me.lng.Name = "lng"
        Me.lng.ReadOnly = True
        Me.lng.Width = 125
        '
        'ht
        '
        Me.ht.HeaderText = "Column3"
        Me.ht.MinimumWidth = 6
        Me.ht.Name = "ht"
        Me.ht.ReadOnly = True
        Me.ht.Width = 125
        '
        'Int
        '
        Me.Int.DataPropertyName = "IntervalsString"
        Me.Int.HeaderText = "Interval (s)"
        Me.Int.MinimumWidth = 6
        Me.Int.Name = "Int"
        Me.Int.ReadOnly = True
        Me.Int.Width = 125
        '
        'dst
        '
        Me.dst.DataPropertyName = "Distance"
        DataGridViewCellStyle1.Format = "N1"
        DataGridViewCellStyle1.NullValue = Nothing
        Me.dst.DefaultCellStyle = DataGridViewCellStyle1
        Me.dst.HeaderText = "Distance (Miles)"
        Me.dst.MinimumWidth = 6
        Me.dst.Name = "dst"
        Me.dst.ReadOnly = True
        Me.dst.Width = 125
        '
        'prov
        '
        Me.prov.DataPropertyName = "ProviderNames"
        Me.prov.HeaderText = "Provider"
        Me.prov.MinimumWidth = 6
        Me.prov.Name = "prov"
        Me.prov.ReadOnly = True
        Me.prov.Width = 150
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(6, 10)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(721, 34)
        Me.Label9.TabIndex = 1
        Me.Label9.Text = resources.GetString("Label9.Text")
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.CheckBox1)
        Me.TabPage4.Controls.Add(Me.creditLbl)
        Me.TabPage4.Controls.Add(Me.Label21)
        Me.TabPage4.Controls.Add(Me.connect_btn)
        Me.TabPage4.Controls.Add(Me.Secret)
        Me.TabPage4.Controls.Add(Me.cID)
        Me.TabPage4.Controls.Add(Me.Label19)
        Me.TabPage4.Controls.Add(Me.Label20)
        Me.TabPage4.Controls.Add(Me.LinkLabel1)
        Me.TabPage4.Location = New System.Drawing.Point(4, 27)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(733, 401)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "MakeItAccurate"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(121, 151)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(174, 19)
        Me.CheckBox1.TabIndex = 151
        Me.CheckBox1.Text = "Remember account details"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'creditLbl
        '
        Me.creditLbl.AutoSize = True
        Me.creditLbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.creditLbl.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.creditLbl.Location = New System.Drawing.Point(26, 242)
        Me.creditLbl.Name = "creditLbl"
        Me.creditLbl.Size = New System.Drawing.Size(246, 18)
        Me.creditLbl.TabIndex = 150
        Me.creditLbl.Text = "Available credit: 'not connected'"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(19, 33)
        Me.Label21.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(383, 15)
        Me.Label21.TabIndex = 10
        Me.Label21.Text = "You can get your account credentials from the API integration page at:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Secret
        '
        Me.Secret.Location = New System.Drawing.Point(121, 118)
        Me.Secret.Margin = New System.Windows.Forms.Padding(2)
        Me.Secret.Name = "Secret"
        Me.Secret.Size = New System.Drawing.Size(229, 21)
        Me.Secret.TabIndex = 8
        '
        'cID
        '
        Me.cID.Location = New System.Drawing.Point(121, 84)
        Me.cID.Margin = New System.Windows.Forms.Padding(2)
        Me.cID.Name = "cID"
        Me.cID.Size = New System.Drawing.Size(229, 21)
        Me.cID.TabIndex = 6
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(26, 121)
        Me.Label19.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(76, 15)
        Me.Label19.TabIndex = 7
        Me.Label19.Text = "Client Secret"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(26, 86)
        Me.Label20.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(53, 15)
        Me.Label20.TabIndex = 5
        Me.Label20.Text = "Client ID"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(424, 33)
        Me.LinkLabel1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(201, 15)
        Me.LinkLabel1.TabIndex = 1
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "https://app.makeitaccurate.com/app"
        '
        'TabControl1
        '
        Me.TabControl1.Appearance = System.Windows.Forms.TabAppearance.Buttons
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(12, 136)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(741, 432)
        Me.TabControl1.TabIndex = 153
        '
        'connect_btn
        '
        Me.connect_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.connect_btn.BorderColor = System.Drawing.Color.Black
        Me.connect_btn.BorderRadius = 5
        Me.connect_btn.BorderSize = 0
        Me.connect_btn.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.connect_btn.ForeColor = System.Drawing.Color.White
        Me.connect_btn.Icon = Nothing
        Me.connect_btn.IconToggled = False
        Me.connect_btn.Location = New System.Drawing.Point(121, 182)
        Me.connect_btn.Margin = New System.Windows.Forms.Padding(2)
        Me.connect_btn.Name = "connect_btn"
        Me.connect_btn.Size = New System.Drawing.Size(76, 24)
        Me.connect_btn.TabIndex = 9
        Me.connect_btn.Text = "Connect"
        Me.connect_btn.ToggledIcon = Nothing
        '
        'getcors_btn
        '
        Me.getcors_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.getcors_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.getcors_btn.BorderColor = System.Drawing.Color.Black
        Me.getcors_btn.BorderRadius = 5
        Me.getcors_btn.BorderSize = 0
        Me.getcors_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.getcors_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.getcors_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.getcors_btn.Icon = Nothing
        Me.getcors_btn.IconToggled = False
        Me.getcors_btn.Location = New System.Drawing.Point(300, 360)
        Me.getcors_btn.Name = "getcors_btn"
        Me.getcors_btn.Size = New System.Drawing.Size(140, 25)
        Me.getcors_btn.TabIndex = 149
        Me.getcors_btn.Text = "Get Corrections"
        Me.getcors_btn.ToggledIcon = Nothing
        '
        'show_allday_lst
        '
        Me.show_allday_lst.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.show_allday_lst.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.show_allday_lst.BorderColor = System.Drawing.Color.Black
        Me.show_allday_lst.BorderRadius = 5
        Me.show_allday_lst.BorderSize = 0
        Me.show_allday_lst.Cursor = System.Windows.Forms.Cursors.Hand
        Me.show_allday_lst.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.show_allday_lst.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.show_allday_lst.Icon = Nothing
        Me.show_allday_lst.IconToggled = False
        Me.show_allday_lst.Location = New System.Drawing.Point(207, 39)
        Me.show_allday_lst.Name = "show_allday_lst"
        Me.show_allday_lst.Size = New System.Drawing.Size(140, 25)
        Me.show_allday_lst.TabIndex = 154
        Me.show_allday_lst.Text = "Show Stations"
        Me.show_allday_lst.ToggledIcon = Nothing
        '
        'download_allday
        '
        Me.download_allday.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.download_allday.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.download_allday.BorderColor = System.Drawing.Color.Black
        Me.download_allday.BorderRadius = 5
        Me.download_allday.BorderSize = 0
        Me.download_allday.Cursor = System.Windows.Forms.Cursors.Hand
        Me.download_allday.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.download_allday.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.download_allday.Icon = Nothing
        Me.download_allday.IconToggled = False
        Me.download_allday.Location = New System.Drawing.Point(281, 366)
        Me.download_allday.Name = "download_allday"
        Me.download_allday.Size = New System.Drawing.Size(140, 25)
        Me.download_allday.TabIndex = 151
        Me.download_allday.Text = "Download Station"
        Me.download_allday.ToggledIcon = Nothing
        '
        'Get_cors_btn
        '
        Me.Get_cors_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.Get_cors_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Get_cors_btn.BorderColor = System.Drawing.Color.Black
        Me.Get_cors_btn.BorderRadius = 5
        Me.Get_cors_btn.BorderSize = 0
        Me.Get_cors_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Get_cors_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.Get_cors_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Get_cors_btn.Icon = Nothing
        Me.Get_cors_btn.IconToggled = False
        Me.Get_cors_btn.Location = New System.Drawing.Point(176, 341)
        Me.Get_cors_btn.Name = "Get_cors_btn"
        Me.Get_cors_btn.Size = New System.Drawing.Size(140, 25)
        Me.Get_cors_btn.TabIndex = 148
        Me.Get_cors_btn.Text = "Get Corrections"
        Me.Get_cors_btn.ToggledIcon = Nothing
        '
        'get_vrs_btn
        '
        Me.get_vrs_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.get_vrs_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.get_vrs_btn.BorderColor = System.Drawing.Color.Black
        Me.get_vrs_btn.BorderRadius = 5
        Me.get_vrs_btn.BorderSize = 0
        Me.get_vrs_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.get_vrs_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.get_vrs_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.get_vrs_btn.Icon = Nothing
        Me.get_vrs_btn.IconToggled = False
        Me.get_vrs_btn.Location = New System.Drawing.Point(227, 238)
        Me.get_vrs_btn.Name = "get_vrs_btn"
        Me.get_vrs_btn.Size = New System.Drawing.Size(140, 25)
        Me.get_vrs_btn.TabIndex = 150
        Me.get_vrs_btn.Text = "Get Corrections"
        Me.get_vrs_btn.ToggledIcon = Nothing
        '
        'ubx2rnx
        '
        Me.ubx2rnx.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.ubx2rnx.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ubx2rnx.BorderColor = System.Drawing.Color.Black
        Me.ubx2rnx.BorderRadius = 5
        Me.ubx2rnx.BorderSize = 0
        Me.ubx2rnx.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ubx2rnx.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.ubx2rnx.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ubx2rnx.Icon = Nothing
        Me.ubx2rnx.IconToggled = False
        Me.ubx2rnx.Location = New System.Drawing.Point(48, 80)
        Me.ubx2rnx.Name = "ubx2rnx"
        Me.ubx2rnx.Size = New System.Drawing.Size(185, 25)
        Me.ubx2rnx.TabIndex = 156
        Me.ubx2rnx.Text = "UBX to rinex"
        Me.ubx2rnx.ToggledIcon = Nothing
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.BorderColor = System.Drawing.Color.Black
        Me.Button1.BorderRadius = 5
        Me.Button1.BorderSize = 0
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.Button1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Button1.Icon = Nothing
        Me.Button1.IconToggled = False
        Me.Button1.Location = New System.Drawing.Point(48, 35)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(185, 25)
        Me.Button1.TabIndex = 155
        Me.Button1.Text = "Compressed rinex to rinex"
        Me.Button1.ToggledIcon = Nothing
        '
        'Ok_btn
        '
        Me.Ok_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.Ok_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Ok_btn.BorderColor = System.Drawing.Color.Black
        Me.Ok_btn.BorderRadius = 5
        Me.Ok_btn.BorderSize = 0
        Me.Ok_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Ok_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.Ok_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Ok_btn.Icon = Nothing
        Me.Ok_btn.IconToggled = False
        Me.Ok_btn.Location = New System.Drawing.Point(326, 332)
        Me.Ok_btn.Name = "Ok_btn"
        Me.Ok_btn.Size = New System.Drawing.Size(80, 25)
        Me.Ok_btn.TabIndex = 155
        Me.Ok_btn.Text = "OK"
        Me.Ok_btn.ToggledIcon = Nothing
        '
        'base_station_cs_change_button
        '
        Me.base_station_cs_change_button.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.base_station_cs_change_button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.base_station_cs_change_button.BorderColor = System.Drawing.Color.Black
        Me.base_station_cs_change_button.BorderRadius = 5
        Me.base_station_cs_change_button.BorderSize = 0
        Me.base_station_cs_change_button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.base_station_cs_change_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.base_station_cs_change_button.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.base_station_cs_change_button.Icon = Nothing
        Me.base_station_cs_change_button.IconToggled = False
        Me.base_station_cs_change_button.Location = New System.Drawing.Point(350, 48)
        Me.base_station_cs_change_button.Name = "base_station_cs_change_button"
        Me.base_station_cs_change_button.Size = New System.Drawing.Size(80, 25)
        Me.base_station_cs_change_button.TabIndex = 153
        Me.base_station_cs_change_button.Text = "Change"
        Me.base_station_cs_change_button.ToggledIcon = Nothing
        '
        'set_prjs_btn
        '
        Me.set_prjs_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.set_prjs_btn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.set_prjs_btn.BorderColor = System.Drawing.Color.Black
        Me.set_prjs_btn.BorderRadius = 5
        Me.set_prjs_btn.BorderSize = 0
        Me.set_prjs_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.set_prjs_btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.set_prjs_btn.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.set_prjs_btn.Icon = Nothing
        Me.set_prjs_btn.IconToggled = False
        Me.set_prjs_btn.Location = New System.Drawing.Point(470, 167)
        Me.set_prjs_btn.Name = "set_prjs_btn"
        Me.set_prjs_btn.Size = New System.Drawing.Size(148, 25)
        Me.set_prjs_btn.TabIndex = 147
        Me.set_prjs_btn.Text = "Coordinate System"
        Me.set_prjs_btn.ToggledIcon = Nothing
        '
        'OpenBase
        '
        Me.OpenBase.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.OpenBase.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.OpenBase.BorderColor = System.Drawing.Color.Black
        Me.OpenBase.BorderRadius = 5
        Me.OpenBase.BorderSize = 0
        Me.OpenBase.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OpenBase.Enabled = False
        Me.OpenBase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
        Me.OpenBase.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.OpenBase.Icon = Nothing
        Me.OpenBase.IconToggled = False
        Me.OpenBase.Location = New System.Drawing.Point(470, 14)
        Me.OpenBase.Name = "OpenBase"
        Me.OpenBase.Size = New System.Drawing.Size(148, 25)
        Me.OpenBase.TabIndex = 60
        Me.OpenBase.Text = "Open Rinex File"
        Me.OpenBase.ToggledIcon = Nothing
        '
        'Base_station_frm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(765, 560)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.base_panel)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Ellipsoid_radio)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Base_station_frm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Base Station Input"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.base_info, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.base_panel.ResumeLayout(False)
        Me.base_panel.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.net_box.ResumeLayout(False)
        Me.net_box.PerformLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.Allday_gridview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.CorsLoadingPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SortGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CorsGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
