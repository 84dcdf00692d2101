<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VerityCloud
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VerityCloud))
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Results = New System.Windows.Forms.Button()
        Me.Upload = New System.Windows.Forms.Button()
        Me.Import_gcps = New System.Windows.Forms.Button()
        Me.Import_Photos = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.workflow_label = New System.Windows.Forms.Label()
        Me.LogoPanel = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.results_group = New System.Windows.Forms.Panel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.button_group2 = New System.Windows.Forms.Panel()
        Me.import_gcp_file = New System.Windows.Forms.Button()
        Me.upload_group = New System.Windows.Forms.Panel()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.UploadProgressBar = New System.Windows.Forms.ProgressBar()
        Me.button_group = New System.Windows.Forms.Panel()
        Me.import_imgcoords = New System.Windows.Forms.Button()
        Me.loading_label = New System.Windows.Forms.Label()
        Me.import_folder = New System.Windows.Forms.Button()
        Me.photo_grid_panel = New System.Windows.Forms.Panel()
        Me.ImageGridView = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GCP_Panel = New System.Windows.Forms.Panel()
        Me.ImageControl2 = New PhotoPPK.ImageControl()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.gcp_label = New System.Windows.Forms.Label()
        Me.Filter_by_gcp = New System.Windows.Forms.CheckBox()
        Me.image_label = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Cancel_mark = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.GCP_GridView = New System.Windows.Forms.DataGridView()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.Upload_Panel = New System.Windows.Forms.Panel()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CheckBox7 = New System.Windows.Forms.CheckBox()
        Me.gsd_box = New System.Windows.Forms.ComboBox()
        Me.CheckBox6 = New System.Windows.Forms.CheckBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.prjname = New System.Windows.Forms.TextBox()
        Me.username = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.pass = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.upload_button = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.status_gridview = New System.Windows.Forms.DataGridView()
        Me.pname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.stat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.img_count = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.Column12 = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.update_button = New System.Windows.Forms.Button()
        Me.Results_Panel = New System.Windows.Forms.Panel()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.results_group.SuspendLayout()
        Me.button_group2.SuspendLayout()
        Me.upload_group.SuspendLayout()
        Me.button_group.SuspendLayout()
        Me.photo_grid_panel.SuspendLayout()
        CType(Me.ImageGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GCP_Panel.SuspendLayout()
        CType(Me.GCP_GridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Upload_Panel.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.status_gridview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Results_Panel.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Panel1.Controls.Add(Me.Results)
        Me.Panel1.Controls.Add(Me.Upload)
        Me.Panel1.Controls.Add(Me.Import_gcps)
        Me.Panel1.Controls.Add(Me.Import_Photos)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.workflow_label)
        Me.Panel1.Controls.Add(Me.LogoPanel)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(201, 790)
        Me.Panel1.TabIndex = 0
        '
        'Results
        '
        Me.Results.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Results.Dock = System.Windows.Forms.DockStyle.Top
        Me.Results.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.Results.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Results.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Results.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Results.Location = New System.Drawing.Point(0, 241)
        Me.Results.Name = "Results"
        Me.Results.Size = New System.Drawing.Size(201, 36)
        Me.Results.TabIndex = 5
        Me.Results.Text = "4. Results"
        Me.Results.UseVisualStyleBackColor = False
        '
        'Upload
        '
        Me.Upload.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Upload.Dock = System.Windows.Forms.DockStyle.Top
        Me.Upload.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.Upload.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Upload.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Upload.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Upload.Location = New System.Drawing.Point(0, 205)
        Me.Upload.Name = "Upload"
        Me.Upload.Size = New System.Drawing.Size(201, 36)
        Me.Upload.TabIndex = 4
        Me.Upload.Text = "3. Upload and Process"
        Me.Upload.UseVisualStyleBackColor = False
        '
        'Import_gcps
        '
        Me.Import_gcps.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Import_gcps.Dock = System.Windows.Forms.DockStyle.Top
        Me.Import_gcps.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.Import_gcps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Import_gcps.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Import_gcps.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Import_gcps.Location = New System.Drawing.Point(0, 169)
        Me.Import_gcps.Name = "Import_gcps"
        Me.Import_gcps.Size = New System.Drawing.Size(201, 36)
        Me.Import_gcps.TabIndex = 3
        Me.Import_gcps.Text = "2. Ground Control Points"
        Me.Import_gcps.UseVisualStyleBackColor = False
        '
        'Import_Photos
        '
        Me.Import_Photos.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Import_Photos.Dock = System.Windows.Forms.DockStyle.Top
        Me.Import_Photos.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.Import_Photos.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Import_Photos.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Import_Photos.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Import_Photos.Location = New System.Drawing.Point(0, 132)
        Me.Import_Photos.Name = "Import_Photos"
        Me.Import_Photos.Size = New System.Drawing.Size(201, 37)
        Me.Import_Photos.TabIndex = 2
        Me.Import_Photos.Text = "1. Import Photos"
        Me.Import_Photos.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label7.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ButtonFace
        Me.Label7.Location = New System.Drawing.Point(0, 112)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(0, 20)
        Me.Label7.TabIndex = 8
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label6.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ButtonFace
        Me.Label6.Location = New System.Drawing.Point(0, 92)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(137, 20)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "           Workflow"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'workflow_label
        '
        Me.workflow_label.AutoSize = True
        Me.workflow_label.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.workflow_label.Dock = System.Windows.Forms.DockStyle.Top
        Me.workflow_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.workflow_label.ForeColor = System.Drawing.SystemColors.ButtonFace
        Me.workflow_label.Location = New System.Drawing.Point(0, 72)
        Me.workflow_label.Name = "workflow_label"
        Me.workflow_label.Size = New System.Drawing.Size(0, 20)
        Me.workflow_label.TabIndex = 6
        Me.workflow_label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LogoPanel
        '
        Me.LogoPanel.BackColor = System.Drawing.Color.White
        Me.LogoPanel.BackgroundImage = My.Resources.Resources._4dmapper
        Me.LogoPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.LogoPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.LogoPanel.Location = New System.Drawing.Point(0, 0)
        Me.LogoPanel.Name = "LogoPanel"
        Me.LogoPanel.Size = New System.Drawing.Size(201, 72)
        Me.LogoPanel.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Panel2.Controls.Add(Me.results_group)
        Me.Panel2.Controls.Add(Me.button_group2)
        Me.Panel2.Controls.Add(Me.upload_group)
        Me.Panel2.Controls.Add(Me.button_group)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(201, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1272, 69)
        Me.Panel2.TabIndex = 1
        '
        'results_group
        '
        Me.results_group.Controls.Add(Me.Label11)
        Me.results_group.Location = New System.Drawing.Point(20, 14)
        Me.results_group.Name = "results_group"
        Me.results_group.Size = New System.Drawing.Size(1161, 45)
        Me.results_group.TabIndex = 110
        Me.results_group.Visible = False
        '
        'Label11
        '
        Me.Label11.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.Label11.Location = New System.Drawing.Point(33, 10)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(421, 22)
        Me.Label11.TabIndex = 109
        Me.Label11.Text = "Processing status,reports and results"
        '
        'button_group2
        '
        Me.button_group2.Controls.Add(Me.import_gcp_file)
        Me.button_group2.Location = New System.Drawing.Point(34, 11)
        Me.button_group2.Name = "button_group2"
        Me.button_group2.Size = New System.Drawing.Size(1161, 45)
        Me.button_group2.TabIndex = 3
        Me.button_group2.Visible = False
        '
        'import_gcp_file
        '
        Me.import_gcp_file.BackColor = System.Drawing.Color.Transparent
        Me.import_gcp_file.BackgroundImage = My.Resources.Resources.btn
        Me.import_gcp_file.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.import_gcp_file.Cursor = System.Windows.Forms.Cursors.Hand
        Me.import_gcp_file.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_gcp_file.FlatAppearance.BorderSize = 0
        Me.import_gcp_file.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_gcp_file.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_gcp_file.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.import_gcp_file.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.import_gcp_file.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.import_gcp_file.Location = New System.Drawing.Point(21, 0)
        Me.import_gcp_file.Name = "import_gcp_file"
        Me.import_gcp_file.Size = New System.Drawing.Size(173, 34)
        Me.import_gcp_file.TabIndex = 0
        Me.import_gcp_file.Text = "Import GCPs from File"
        Me.import_gcp_file.UseVisualStyleBackColor = False
        '
        'upload_group
        '
        Me.upload_group.Controls.Add(Me.Label19)
        Me.upload_group.Controls.Add(Me.UploadProgressBar)
        Me.upload_group.Location = New System.Drawing.Point(34, 12)
        Me.upload_group.Name = "upload_group"
        Me.upload_group.Size = New System.Drawing.Size(891, 47)
        Me.upload_group.TabIndex = 119
        Me.upload_group.Visible = False
        '
        'Label19
        '
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.Label19.Location = New System.Drawing.Point(20, 12)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(282, 22)
        Me.Label19.TabIndex = 108
        Me.Label19.Text = "Upload for Processing"
        '
        'UploadProgressBar
        '
        Me.UploadProgressBar.Location = New System.Drawing.Point(316, 12)
        Me.UploadProgressBar.Name = "UploadProgressBar"
        Me.UploadProgressBar.Size = New System.Drawing.Size(249, 23)
        Me.UploadProgressBar.TabIndex = 111
        Me.UploadProgressBar.Visible = False
        '
        'button_group
        '
        Me.button_group.Controls.Add(Me.import_imgcoords)
        Me.button_group.Controls.Add(Me.loading_label)
        Me.button_group.Controls.Add(Me.import_folder)
        Me.button_group.Location = New System.Drawing.Point(34, 18)
        Me.button_group.Name = "button_group"
        Me.button_group.Size = New System.Drawing.Size(691, 35)
        Me.button_group.TabIndex = 0
        '
        'import_imgcoords
        '
        Me.import_imgcoords.BackColor = System.Drawing.Color.Transparent
        Me.import_imgcoords.BackgroundImage = My.Resources.Resources.btn
        Me.import_imgcoords.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.import_imgcoords.Cursor = System.Windows.Forms.Cursors.Hand
        Me.import_imgcoords.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_imgcoords.FlatAppearance.BorderSize = 0
        Me.import_imgcoords.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_imgcoords.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_imgcoords.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.import_imgcoords.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.import_imgcoords.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.import_imgcoords.Location = New System.Drawing.Point(195, 1)
        Me.import_imgcoords.Name = "import_imgcoords"
        Me.import_imgcoords.Size = New System.Drawing.Size(185, 34)
        Me.import_imgcoords.TabIndex = 4
        Me.import_imgcoords.Text = "Import Image Coordinates"
        Me.import_imgcoords.UseVisualStyleBackColor = False
        '
        'loading_label
        '
        Me.loading_label.AutoSize = True
        Me.loading_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.loading_label.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.loading_label.Location = New System.Drawing.Point(385, 11)
        Me.loading_label.Name = "loading_label"
        Me.loading_label.Size = New System.Drawing.Size(87, 18)
        Me.loading_label.TabIndex = 1
        Me.loading_label.Text = "Loading ..."
        Me.loading_label.Visible = False
        '
        'import_folder
        '
        Me.import_folder.BackColor = System.Drawing.Color.Transparent
        Me.import_folder.BackgroundImage = My.Resources.Resources.btn
        Me.import_folder.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.import_folder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.import_folder.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_folder.FlatAppearance.BorderSize = 0
        Me.import_folder.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.import_folder.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.import_folder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.import_folder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.import_folder.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.import_folder.Location = New System.Drawing.Point(0, 1)
        Me.import_folder.Name = "import_folder"
        Me.import_folder.Size = New System.Drawing.Size(185, 34)
        Me.import_folder.TabIndex = 0
        Me.import_folder.Text = "Open Image Folder"
        Me.import_folder.UseVisualStyleBackColor = False
        '
        'photo_grid_panel
        '
        Me.photo_grid_panel.Controls.Add(Me.ImageGridView)
        Me.photo_grid_panel.Location = New System.Drawing.Point(238, 144)
        Me.photo_grid_panel.Name = "photo_grid_panel"
        Me.photo_grid_panel.Size = New System.Drawing.Size(838, 370)
        Me.photo_grid_panel.TabIndex = 2
        '
        'ImageGridView
        '
        Me.ImageGridView.AllowUserToAddRows = False
        Me.ImageGridView.AllowUserToDeleteRows = False
        Me.ImageGridView.BackgroundColor = System.Drawing.Color.White
        Me.ImageGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ImageGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column5, Me.Column2, Me.Column3, Me.Column4})
        Me.ImageGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ImageGridView.Location = New System.Drawing.Point(0, 0)
        Me.ImageGridView.Name = "ImageGridView"
        Me.ImageGridView.ReadOnly = True
        Me.ImageGridView.Size = New System.Drawing.Size(838, 370)
        Me.ImageGridView.TabIndex = 0
        '
        'Column1
        '
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Column1.DefaultCellStyle = DataGridViewCellStyle1
        Me.Column1.HeaderText = "Image Name"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 150
        '
        'Column5
        '
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Column5.DefaultCellStyle = DataGridViewCellStyle2
        Me.Column5.HeaderText = "Image Date/Time"
        Me.Column5.Name = "Column5"
        Me.Column5.ReadOnly = True
        Me.Column5.Width = 180
        '
        'Column2
        '
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Column2.DefaultCellStyle = DataGridViewCellStyle3
        Me.Column2.HeaderText = "Latitude"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.Width = 150
        '
        'Column3
        '
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Column3.DefaultCellStyle = DataGridViewCellStyle4
        Me.Column3.HeaderText = "Longitude"
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.Width = 150
        '
        'Column4
        '
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Column4.DefaultCellStyle = DataGridViewCellStyle5
        Me.Column4.HeaderText = "Elevation"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        '
        'GCP_Panel
        '
        Me.GCP_Panel.Controls.Add(Me.ImageControl2)
        Me.GCP_Panel.Controls.Add(Me.Label10)
        Me.GCP_Panel.Controls.Add(Me.Label9)
        Me.GCP_Panel.Controls.Add(Me.gcp_label)
        Me.GCP_Panel.Controls.Add(Me.Filter_by_gcp)
        Me.GCP_Panel.Controls.Add(Me.image_label)
        Me.GCP_Panel.Controls.Add(Me.Label1)
        Me.GCP_Panel.Controls.Add(Me.ListView1)
        Me.GCP_Panel.Controls.Add(Me.Label3)
        Me.GCP_Panel.Controls.Add(Me.Cancel_mark)
        Me.GCP_Panel.Controls.Add(Me.Button7)
        Me.GCP_Panel.Controls.Add(Me.Button6)
        Me.GCP_Panel.Controls.Add(Me.GCP_GridView)
        Me.GCP_Panel.Location = New System.Drawing.Point(646, 75)
        Me.GCP_Panel.Name = "GCP_Panel"
        Me.GCP_Panel.Size = New System.Drawing.Size(730, 448)
        Me.GCP_Panel.TabIndex = 2
        '
        'ImageControl2
        '
        Me.ImageControl2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ImageControl2.Image = Nothing
        Me.ImageControl2.initialimage = Nothing
        Me.ImageControl2.Location = New System.Drawing.Point(597, 37)
        Me.ImageControl2.Name = "ImageControl2"
        Me.ImageControl2.Origin = New System.Drawing.Point(0, 0)
        Me.ImageControl2.PanButton = System.Windows.Forms.MouseButtons.Left
        Me.ImageControl2.PanMode = True
        Me.ImageControl2.ScrollbarsVisible = True
        Me.ImageControl2.Size = New System.Drawing.Size(98, 76)
        Me.ImageControl2.StretchImageToFit = False
        Me.ImageControl2.TabIndex = 146
        Me.ImageControl2.ZoomFactor = 1.0R
        Me.ImageControl2.ZoomOnMouseWheel = True
        '
        'Label10
        '
        Me.Label10.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Gray
        Me.Label10.Location = New System.Drawing.Point(14, 411)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(318, 13)
        Me.Label10.TabIndex = 145
        Me.Label10.Text = "Ifcheck box is not enabled the GCP will be used as a check point."
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Gray
        Me.Label9.Location = New System.Drawing.Point(14, 386)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(452, 13)
        Me.Label9.TabIndex = 144
        Me.Label9.Text = "Click on any GCP to activate. Click and tick the check box to use the GCP as a con" & _
    "trol point.  " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'gcp_label
        '
        Me.gcp_label.AutoSize = True
        Me.gcp_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gcp_label.ForeColor = System.Drawing.Color.Gray
        Me.gcp_label.Location = New System.Drawing.Point(598, 12)
        Me.gcp_label.Name = "gcp_label"
        Me.gcp_label.Size = New System.Drawing.Size(73, 20)
        Me.gcp_label.TabIndex = 143
        Me.gcp_label.Text = "GCP No"
        '
        'Filter_by_gcp
        '
        Me.Filter_by_gcp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Filter_by_gcp.AutoSize = True
        Me.Filter_by_gcp.Location = New System.Drawing.Point(603, 151)
        Me.Filter_by_gcp.Name = "Filter_by_gcp"
        Me.Filter_by_gcp.Size = New System.Drawing.Size(237, 17)
        Me.Filter_by_gcp.TabIndex = 142
        Me.Filter_by_gcp.Text = "Filter photos by selected ground control point"
        Me.Filter_by_gcp.UseVisualStyleBackColor = True
        '
        'image_label
        '
        Me.image_label.AutoSize = True
        Me.image_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.image_label.ForeColor = System.Drawing.Color.Gray
        Me.image_label.Location = New System.Drawing.Point(805, 12)
        Me.image_label.Name = "image_label"
        Me.image_label.Size = New System.Drawing.Size(86, 20)
        Me.image_label.TabIndex = 141
        Me.image_label.Text = "Image No"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Gray
        Me.Label1.Location = New System.Drawing.Point(14, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(236, 13)
        Me.Label1.TabIndex = 140
        Me.Label1.Text = "Click on a Ground Control Point to start marking. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView1.Location = New System.Drawing.Point(597, 174)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(108, 195)
        Me.ListView1.TabIndex = 138
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Gray
        Me.Label3.Location = New System.Drawing.Point(600, 123)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(197, 13)
        Me.Label3.TabIndex = 137
        Me.Label3.Text = "Double click to mark the point on image."
        '
        'Cancel_mark
        '
        Me.Cancel_mark.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cancel_mark.BackgroundImage = CType(resources.GetObject("Cancel_mark.BackgroundImage"), System.Drawing.Image)
        Me.Cancel_mark.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Cancel_mark.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Cancel_mark.Enabled = False
        Me.Cancel_mark.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Cancel_mark.FlatAppearance.BorderSize = 0
        Me.Cancel_mark.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Cancel_mark.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Cancel_mark.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Cancel_mark.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Cancel_mark.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel_mark.ForeColor = System.Drawing.Color.Transparent
        Me.Cancel_mark.Location = New System.Drawing.Point(575, 391)
        Me.Cancel_mark.Name = "Cancel_mark"
        Me.Cancel_mark.Size = New System.Drawing.Size(108, 33)
        Me.Cancel_mark.TabIndex = 135
        Me.Cancel_mark.Tag = "0"
        Me.Cancel_mark.Text = "Undo Marker"
        Me.Cancel_mark.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button7.Image = CType(resources.GetObject("Button7.Image"), System.Drawing.Image)
        Me.Button7.Location = New System.Drawing.Point(701, 69)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(29, 30)
        Me.Button7.TabIndex = 134
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button6.Image = CType(resources.GetObject("Button6.Image"), System.Drawing.Image)
        Me.Button6.Location = New System.Drawing.Point(701, 37)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(29, 30)
        Me.Button6.TabIndex = 133
        Me.Button6.UseVisualStyleBackColor = True
        '
        'GCP_GridView
        '
        Me.GCP_GridView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GCP_GridView.BackgroundColor = System.Drawing.Color.White
        Me.GCP_GridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GCP_GridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column6, Me.Column7, Me.Column8, Me.Column9, Me.Column10})
        Me.GCP_GridView.Location = New System.Drawing.Point(15, 37)
        Me.GCP_GridView.Name = "GCP_GridView"
        Me.GCP_GridView.Size = New System.Drawing.Size(576, 332)
        Me.GCP_GridView.TabIndex = 0
        '
        'Column6
        '
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Column6.DefaultCellStyle = DataGridViewCellStyle6
        Me.Column6.HeaderText = "ID"
        Me.Column6.Name = "Column6"
        Me.Column6.Width = 60
        '
        'Column7
        '
        Me.Column7.HeaderText = "Lat"
        Me.Column7.Name = "Column7"
        Me.Column7.Width = 120
        '
        'Column8
        '
        Me.Column8.HeaderText = "Long"
        Me.Column8.Name = "Column8"
        Me.Column8.Width = 120
        '
        'Column9
        '
        Me.Column9.HeaderText = "Elevation"
        Me.Column9.Name = "Column9"
        Me.Column9.Width = 80
        '
        'Column10
        '
        Me.Column10.HeaderText = "Use as Control Points"
        Me.Column10.Name = "Column10"
        Me.Column10.Width = 150
        '
        'Upload_Panel
        '
        Me.Upload_Panel.Controls.Add(Me.GroupBox3)
        Me.Upload_Panel.Location = New System.Drawing.Point(207, 214)
        Me.Upload_Panel.Name = "Upload_Panel"
        Me.Upload_Panel.Size = New System.Drawing.Size(1239, 564)
        Me.Upload_Panel.TabIndex = 3
        Me.Upload_Panel.Visible = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.Button2)
        Me.GroupBox3.Controls.Add(Me.Button1)
        Me.GroupBox3.Controls.Add(Me.PictureBox1)
        Me.GroupBox3.Controls.Add(Me.GroupBox5)
        Me.GroupBox3.Controls.Add(Me.GroupBox4)
        Me.GroupBox3.Controls.Add(Me.upload_button)
        Me.GroupBox3.Location = New System.Drawing.Point(14, 32)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(1191, 529)
        Me.GroupBox3.TabIndex = 115
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Create 3D/4D Models and Orthophotos for Inspection/Mapping"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(599, 353)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 127
        Me.Button2.Text = "Button2"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(553, 171)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 126
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = My.Resources.Resources.loading
        Me.PictureBox1.Location = New System.Drawing.Point(652, 208)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(77, 69)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 124
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.CheckBox4)
        Me.GroupBox5.Controls.Add(Me.CheckBox1)
        Me.GroupBox5.Controls.Add(Me.CheckBox7)
        Me.GroupBox5.Controls.Add(Me.gsd_box)
        Me.GroupBox5.Controls.Add(Me.CheckBox6)
        Me.GroupBox5.Controls.Add(Me.Label16)
        Me.GroupBox5.Controls.Add(Me.CheckBox5)
        Me.GroupBox5.Controls.Add(Me.CheckBox2)
        Me.GroupBox5.Controls.Add(Me.CheckBox3)
        Me.GroupBox5.Location = New System.Drawing.Point(20, 240)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(448, 162)
        Me.GroupBox5.TabIndex = 123
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Select Output formats:"
        '
        'CheckBox4
        '
        Me.CheckBox4.AutoSize = True
        Me.CheckBox4.Enabled = False
        Me.CheckBox4.Location = New System.Drawing.Point(16, 78)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(124, 17)
        Me.CheckBox4.TabIndex = 117
        Me.CheckBox4.Text = "Generate PointCloud"
        Me.CheckBox4.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Location = New System.Drawing.Point(16, 30)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(127, 17)
        Me.CheckBox1.TabIndex = 112
        Me.CheckBox1.Text = "Generate OrthoPhoto"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'CheckBox7
        '
        Me.CheckBox7.AutoSize = True
        Me.CheckBox7.Enabled = False
        Me.CheckBox7.Location = New System.Drawing.Point(192, 103)
        Me.CheckBox7.Name = "CheckBox7"
        Me.CheckBox7.Size = New System.Drawing.Size(138, 17)
        Me.CheckBox7.TabIndex = 121
        Me.CheckBox7.Text = "Generate Contour Lines"
        Me.CheckBox7.UseVisualStyleBackColor = True
        '
        'gsd_box
        '
        Me.gsd_box.FormattingEnabled = True
        Me.gsd_box.Items.AddRange(New Object() {"0.01", "0.02", "0.03", "0.04", "0.05", "0.06", "0.07", "0.08", "0.09", "0.10"})
        Me.gsd_box.Location = New System.Drawing.Point(325, 28)
        Me.gsd_box.Name = "gsd_box"
        Me.gsd_box.Size = New System.Drawing.Size(47, 21)
        Me.gsd_box.TabIndex = 113
        Me.gsd_box.Text = "0.02"
        '
        'CheckBox6
        '
        Me.CheckBox6.AutoSize = True
        Me.CheckBox6.Enabled = False
        Me.CheckBox6.Location = New System.Drawing.Point(192, 55)
        Me.CheckBox6.Name = "CheckBox6"
        Me.CheckBox6.Size = New System.Drawing.Size(150, 17)
        Me.CheckBox6.TabIndex = 120
        Me.CheckBox6.Text = "Generate Bare Earth DEM"
        Me.CheckBox6.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(189, 29)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(130, 13)
        Me.Label16.TabIndex = 114
        Me.Label16.Text = "Orthophoto Resolution(m):" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Enabled = False
        Me.CheckBox5.Location = New System.Drawing.Point(192, 78)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.Size = New System.Drawing.Size(226, 17)
        Me.CheckBox5.TabIndex = 119
        Me.CheckBox5.Text = "Generate Ground BreakLines (RidgeLines)"
        Me.CheckBox5.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Checked = True
        Me.CheckBox2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox2.Location = New System.Drawing.Point(16, 55)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(97, 17)
        Me.CheckBox2.TabIndex = 115
        Me.CheckBox2.Text = "Generate DSM"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Enabled = False
        Me.CheckBox3.Location = New System.Drawing.Point(16, 103)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(116, 17)
        Me.CheckBox3.TabIndex = 116
        Me.CheckBox3.Text = "Generate 3D Mesh"
        Me.CheckBox3.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.LinkLabel2)
        Me.GroupBox4.Controls.Add(Me.prjname)
        Me.GroupBox4.Controls.Add(Me.username)
        Me.GroupBox4.Controls.Add(Me.Label20)
        Me.GroupBox4.Controls.Add(Me.pass)
        Me.GroupBox4.Controls.Add(Me.Label4)
        Me.GroupBox4.Controls.Add(Me.Label5)
        Me.GroupBox4.Location = New System.Drawing.Point(16, 32)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(448, 186)
        Me.GroupBox4.TabIndex = 122
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "4DMapper Login Details:"
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.Location = New System.Drawing.Point(33, 157)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(197, 13)
        Me.LinkLabel2.TabIndex = 111
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Not signed up? Create an account here."
        '
        'prjname
        '
        Me.prjname.Location = New System.Drawing.Point(170, 121)
        Me.prjname.Name = "prjname"
        Me.prjname.Size = New System.Drawing.Size(192, 20)
        Me.prjname.TabIndex = 110
        Me.prjname.Text = "Untitled Project"
        '
        'username
        '
        Me.username.Location = New System.Drawing.Point(169, 46)
        Me.username.Name = "username"
        Me.username.Size = New System.Drawing.Size(192, 20)
        Me.username.TabIndex = 0
        '
        'Label20
        '
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.ForeColor = System.Drawing.Color.Black
        Me.Label20.Location = New System.Drawing.Point(30, 124)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(126, 20)
        Me.Label20.TabIndex = 109
        Me.Label20.Text = "Project Name to Create :"
        '
        'pass
        '
        Me.pass.Location = New System.Drawing.Point(170, 80)
        Me.pass.Name = "pass"
        Me.pass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pass.Size = New System.Drawing.Size(191, 20)
        Me.pass.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(92, 49)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 23)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Username :"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(94, 84)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 16)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Password :"
        '
        'upload_button
        '
        Me.upload_button.BackgroundImage = My.Resources.Resources.btn
        Me.upload_button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.upload_button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.upload_button.FlatAppearance.BorderColor = System.Drawing.Color.WhiteSmoke
        Me.upload_button.FlatAppearance.BorderSize = 0
        Me.upload_button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.WhiteSmoke
        Me.upload_button.FlatAppearance.MouseOverBackColor = System.Drawing.Color.WhiteSmoke
        Me.upload_button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.upload_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.upload_button.ForeColor = System.Drawing.Color.White
        Me.upload_button.Location = New System.Drawing.Point(116, 483)
        Me.upload_button.Name = "upload_button"
        Me.upload_button.Size = New System.Drawing.Size(204, 35)
        Me.upload_button.TabIndex = 106
        Me.upload_button.Text = "Upload and Start Processing"
        Me.upload_button.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(172, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(115, 13)
        Me.Label2.TabIndex = 117
        Me.Label2.Text = "Processing jobs status:"
        '
        'status_gridview
        '
        Me.status_gridview.AllowUserToAddRows = False
        Me.status_gridview.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.status_gridview.BackgroundColor = System.Drawing.Color.White
        Me.status_gridview.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.status_gridview.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.pname, Me.stat, Me.img_count, Me.Column11, Me.Column12})
        Me.status_gridview.Location = New System.Drawing.Point(21, 57)
        Me.status_gridview.Name = "status_gridview"
        Me.status_gridview.ReadOnly = True
        Me.status_gridview.Size = New System.Drawing.Size(258, 418)
        Me.status_gridview.TabIndex = 116
        '
        'pname
        '
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.pname.DefaultCellStyle = DataGridViewCellStyle7
        Me.pname.HeaderText = "Project Name"
        Me.pname.Name = "pname"
        Me.pname.ReadOnly = True
        '
        'stat
        '
        Me.stat.HeaderText = "Status"
        Me.stat.Name = "stat"
        Me.stat.ReadOnly = True
        '
        'img_count
        '
        Me.img_count.HeaderText = "Number of Images"
        Me.img_count.Name = "img_count"
        Me.img_count.ReadOnly = True
        Me.img_count.Width = 150
        '
        'Column11
        '
        Me.Column11.HeaderText = "View Report"
        Me.Column11.Name = "Column11"
        Me.Column11.ReadOnly = True
        Me.Column11.Text = "Report"
        '
        'Column12
        '
        Me.Column12.HeaderText = "View Results"
        Me.Column12.Name = "Column12"
        Me.Column12.ReadOnly = True
        Me.Column12.Text = "Results"
        '
        'update_button
        '
        Me.update_button.BackColor = System.Drawing.Color.Transparent
        Me.update_button.BackgroundImage = My.Resources.Resources.btn
        Me.update_button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.update_button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.update_button.FlatAppearance.BorderColor = System.Drawing.Color.WhiteSmoke
        Me.update_button.FlatAppearance.BorderSize = 0
        Me.update_button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.WhiteSmoke
        Me.update_button.FlatAppearance.MouseOverBackColor = System.Drawing.Color.WhiteSmoke
        Me.update_button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.update_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.update_button.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.update_button.Location = New System.Drawing.Point(21, 16)
        Me.update_button.Name = "update_button"
        Me.update_button.Size = New System.Drawing.Size(148, 35)
        Me.update_button.TabIndex = 118
        Me.update_button.Tag = "0"
        Me.update_button.Text = "Update Status"
        Me.update_button.UseVisualStyleBackColor = False
        '
        'Results_Panel
        '
        Me.Results_Panel.Controls.Add(Me.update_button)
        Me.Results_Panel.Controls.Add(Me.Label2)
        Me.Results_Panel.Controls.Add(Me.status_gridview)
        Me.Results_Panel.Location = New System.Drawing.Point(538, 87)
        Me.Results_Panel.Name = "Results_Panel"
        Me.Results_Panel.Size = New System.Drawing.Size(298, 236)
        Me.Results_Panel.TabIndex = 4
        Me.Results_Panel.Visible = False
        '
        'VerityCloud
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1473, 790)
        Me.Controls.Add(Me.Results_Panel)
        Me.Controls.Add(Me.GCP_Panel)
        Me.Controls.Add(Me.Upload_Panel)
        Me.Controls.Add(Me.photo_grid_panel)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "VerityCloud"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Photogrammetry Toolkit"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.results_group.ResumeLayout(False)
        Me.button_group2.ResumeLayout(False)
        Me.upload_group.ResumeLayout(False)
        Me.button_group.ResumeLayout(False)
        Me.button_group.PerformLayout()
        Me.photo_grid_panel.ResumeLayout(False)
        CType(Me.ImageGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GCP_Panel.ResumeLayout(False)
        Me.GCP_Panel.PerformLayout()
        CType(Me.GCP_GridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Upload_Panel.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.status_gridview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Results_Panel.ResumeLayout(False)
        Me.Results_Panel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
