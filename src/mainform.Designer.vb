Partial Class mainform
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents RibbonButton1 As mRibbon.RibbonButton
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblDBlocation As System.Windows.Forms.Label
    Friend WithEvents RibbonButton2 As mRibbon.RibbonButton
    Friend WithEvents RibbonButton3 As mRibbon.RibbonButton
    Friend WithEvents RibbonButton4 As mRibbon.RibbonButton
    Friend WithEvents RibbonButton5 As mRibbon.RibbonButton
    Friend WithEvents btnAdd As mRibbon.RibbonButton
    Friend WithEvents btnRemove As mRibbon.RibbonButton
    Friend WithEvents flxstatus As C1.Win.C1FlexGrid.C1FlexGrid

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents txtDBlocation As System.Windows.Forms.TextBox
    Friend WithEvents lblProcess As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents DataGrid1 As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DescLabel As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblAppConfigDate As System.Windows.Forms.Label
    Friend WithEvents BtnChooseDB As System.Windows.Forms.Button
    Friend WithEvents Process1 As System.Diagnostics.Process
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents DataGrid2 As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents PleaseWait As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainform))
        Me.txtDBlocation = New System.Windows.Forms.TextBox()
        Me.lblProcess = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.DataGrid1 = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.BtnChooseDB = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RibbonButton1 = New mRibbon.RibbonButton()
        Me.RibbonButton3 = New mRibbon.RibbonButton()
        Me.RibbonButton4 = New mRibbon.RibbonButton()
        Me.RibbonButton5 = New mRibbon.RibbonButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.flxstatus = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblDBlocation = New System.Windows.Forms.Label()
        Me.DescLabel = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblAppConfigDate = New System.Windows.Forms.Label()
        Me.Process1 = New System.Diagnostics.Process()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnRemove = New mRibbon.RibbonButton()
        Me.btnAdd = New mRibbon.RibbonButton()
        Me.RibbonButton2 = New mRibbon.RibbonButton()
        Me.DataGrid2 = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.PleaseWait = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.flxstatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.DataGrid2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtDBlocation
        '
        Me.txtDBlocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBlocation.Location = New System.Drawing.Point(10, 28)
        Me.txtDBlocation.Name = "txtDBlocation"
        Me.txtDBlocation.Size = New System.Drawing.Size(568, 20)
        Me.txtDBlocation.TabIndex = 1
        Me.txtDBlocation.Text = "c:\"
        '
        'lblProcess
        '
        Me.lblProcess.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProcess.Location = New System.Drawing.Point(96, 8)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(184, 16)
        Me.lblProcess.TabIndex = 2
        Me.lblProcess.Text = "Location of Database to process"
        Me.lblProcess.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBox1.Location = New System.Drawing.Point(637, 373)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(224, 24)
        Me.CheckBox1.TabIndex = 5
        Me.CheckBox1.Text = "Remove records upon succesful import"
        Me.CheckBox1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox1.UseVisualStyleBackColor = False
        Me.CheckBox1.Visible = False
        '
        'DataGrid1
        '
        Me.DataGrid1.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.DataGrid1.ColumnInfo = "10,1,0,0,0,85,Columns:"
        Me.DataGrid1.Location = New System.Drawing.Point(80, 172)
        Me.DataGrid1.Name = "DataGrid1"
        Me.DataGrid1.Size = New System.Drawing.Size(887, 308)
        Me.DataGrid1.Styles = New C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("DataGrid1.Styles"))
        Me.DataGrid1.TabIndex = 0
        Me.DataGrid1.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.RestoreDirectory = True
        '
        'BtnChooseDB
        '
        Me.BtnChooseDB.BackColor = System.Drawing.Color.SkyBlue
        Me.BtnChooseDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnChooseDB.Location = New System.Drawing.Point(584, 28)
        Me.BtnChooseDB.Name = "BtnChooseDB"
        Me.BtnChooseDB.Size = New System.Drawing.Size(24, 24)
        Me.BtnChooseDB.TabIndex = 2
        Me.BtnChooseDB.Text = "..."
        Me.BtnChooseDB.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RibbonButton1)
        Me.GroupBox1.Controls.Add(Me.RibbonButton3)
        Me.GroupBox1.Controls.Add(Me.RibbonButton4)
        Me.GroupBox1.Controls.Add(Me.RibbonButton5)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(12, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(519, 148)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Actions"
        '
        'RibbonButton1
        '
        Me.RibbonButton1.Image = My.Resources.Resources.scanner110x110
        Me.RibbonButton1.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.RibbonButton1.IsFlat = True
        Me.RibbonButton1.IsPressed = False
        Me.RibbonButton1.Location = New System.Drawing.Point(11, 19)
        Me.RibbonButton1.Margin = New System.Windows.Forms.Padding(1)
        Me.RibbonButton1.Name = "RibbonButton1"
        Me.RibbonButton1.Padding = New System.Windows.Forms.Padding(2)
        Me.RibbonButton1.Size = New System.Drawing.Size(115, 125)
        Me.RibbonButton1.TabIndex = 24
        Me.RibbonButton1.Text = "Scanning"
        Me.RibbonButton1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.RibbonButton1, "Launches the Capture Pro utility to manage the indexing of scanned documents""")
        '
        'RibbonButton3
        '
        Me.RibbonButton3.Image = My.Resources.Resources.Screen100x100
        Me.RibbonButton3.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.RibbonButton3.IsFlat = True
        Me.RibbonButton3.IsPressed = False
        Me.RibbonButton3.Location = New System.Drawing.Point(142, 13)
        Me.RibbonButton3.Margin = New System.Windows.Forms.Padding(1)
        Me.RibbonButton3.Name = "RibbonButton3"
        Me.RibbonButton3.Padding = New System.Windows.Forms.Padding(2)
        Me.RibbonButton3.Size = New System.Drawing.Size(115, 131)
        Me.RibbonButton3.TabIndex = 26
        Me.RibbonButton3.Text = "Require Capture Processing"
        Me.RibbonButton3.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.RibbonButton3, "Displays the applications which are ready for processing")
        '
        'RibbonButton4
        '
        Me.RibbonButton4.Image = My.Resources.Resources.process110x110
        Me.RibbonButton4.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.RibbonButton4.IsFlat = True
        Me.RibbonButton4.IsPressed = False
        Me.RibbonButton4.Location = New System.Drawing.Point(271, 13)
        Me.RibbonButton4.Margin = New System.Windows.Forms.Padding(1)
        Me.RibbonButton4.Name = "RibbonButton4"
        Me.RibbonButton4.Padding = New System.Windows.Forms.Padding(2)
        Me.RibbonButton4.Size = New System.Drawing.Size(115, 131)
        Me.RibbonButton4.TabIndex = 27
        Me.RibbonButton4.Text = "Run Capture Process"
        Me.RibbonButton4.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.RibbonButton4, "Processes the selected application(s) listed below")
        '
        'RibbonButton5
        '
        Me.RibbonButton5.Image = My.Resources.Resources.Screen100x100
        Me.RibbonButton5.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.RibbonButton5.IsFlat = True
        Me.RibbonButton5.IsPressed = False
        Me.RibbonButton5.Location = New System.Drawing.Point(400, 13)
        Me.RibbonButton5.Margin = New System.Windows.Forms.Padding(1)
        Me.RibbonButton5.Name = "RibbonButton5"
        Me.RibbonButton5.Padding = New System.Windows.Forms.Padding(2)
        Me.RibbonButton5.Size = New System.Drawing.Size(115, 131)
        Me.RibbonButton5.TabIndex = 28
        Me.RibbonButton5.Text = "Capture Processed"
        Me.RibbonButton5.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.RibbonButton5, "Click here to see details of the applications that have already been processed by" & _
                " Capture")
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.flxstatus)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(542, 2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(428, 148)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Status Information"
        '
        'flxstatus
        '
        Me.flxstatus.ColumnInfo = "10,1,0,0,0,85,Columns:"
        Me.flxstatus.Location = New System.Drawing.Point(6, 13)
        Me.flxstatus.Name = "flxstatus"
        Me.flxstatus.Size = New System.Drawing.Size(418, 129)
        Me.flxstatus.Styles = New C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("flxstatus.Styles"))
        Me.flxstatus.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblDBlocation)
        Me.GroupBox3.Controls.Add(Me.lblProcess)
        Me.GroupBox3.Controls.Add(Me.BtnChooseDB)
        Me.GroupBox3.Controls.Add(Me.txtDBlocation)
        Me.GroupBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(248, 493)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(624, 64)
        Me.GroupBox3.TabIndex = 17
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Data Location"
        '
        'lblDBlocation
        '
        Me.lblDBlocation.AutoSize = True
        Me.lblDBlocation.Location = New System.Drawing.Point(7, 31)
        Me.lblDBlocation.Name = "lblDBlocation"
        Me.lblDBlocation.Size = New System.Drawing.Size(0, 13)
        Me.lblDBlocation.TabIndex = 23
        '
        'DescLabel
        '
        Me.DescLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescLabel.Location = New System.Drawing.Point(13, 153)
        Me.DescLabel.Name = "DescLabel"
        Me.DescLabel.Size = New System.Drawing.Size(705, 16)
        Me.DescLabel.TabIndex = 19
        '
        'lblVersion
        '
        Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(13, 530)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(184, 16)
        Me.lblVersion.TabIndex = 0
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblVersion.Visible = False
        '
        'lblAppConfigDate
        '
        Me.lblAppConfigDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAppConfigDate.Location = New System.Drawing.Point(13, 501)
        Me.lblAppConfigDate.Name = "lblAppConfigDate"
        Me.lblAppConfigDate.Size = New System.Drawing.Size(152, 16)
        Me.lblAppConfigDate.TabIndex = 0
        Me.lblAppConfigDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblAppConfigDate.Visible = False
        '
        'Process1
        '
        Me.Process1.StartInfo.Domain = ""
        Me.Process1.StartInfo.FileName = "C:\Documents and Settings\operator.WORKSTATION01\Desktop\pro.exe"
        Me.Process1.StartInfo.LoadUserProfile = False
        Me.Process1.StartInfo.Password = Nothing
        Me.Process1.StartInfo.StandardErrorEncoding = Nothing
        Me.Process1.StartInfo.StandardOutputEncoding = Nothing
        Me.Process1.StartInfo.UserName = ""
        Me.Process1.SynchronizingObject = Me
        '
        'toolTip
        '
        Me.toolTip.AutomaticDelay = 200
        Me.toolTip.AutoPopDelay = 2000
        Me.toolTip.InitialDelay = 40
        Me.toolTip.ReshowDelay = 40
        Me.toolTip.ShowAlways = True
        '
        'btnRemove
        '
        Me.btnRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemove.Image = My.Resources.Resources.remove40x40
        Me.btnRemove.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnRemove.IsFlat = True
        Me.btnRemove.IsPressed = False
        Me.btnRemove.Location = New System.Drawing.Point(16, 264)
        Me.btnRemove.Margin = New System.Windows.Forms.Padding(1)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Padding = New System.Windows.Forms.Padding(2)
        Me.btnRemove.Size = New System.Drawing.Size(60, 72)
        Me.btnRemove.TabIndex = 27
        Me.btnRemove.Text = "Remove All"
        Me.btnRemove.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.btnRemove, "Click here to deselect all records shown")
        Me.btnRemove.Visible = False
        '
        'btnAdd
        '
        Me.btnAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAdd.Image = My.Resources.Resources.Add40x40
        Me.btnAdd.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnAdd.IsFlat = True
        Me.btnAdd.IsPressed = False
        Me.btnAdd.Location = New System.Drawing.Point(16, 186)
        Me.btnAdd.Margin = New System.Windows.Forms.Padding(1)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Padding = New System.Windows.Forms.Padding(2)
        Me.btnAdd.Size = New System.Drawing.Size(60, 62)
        Me.btnAdd.TabIndex = 26
        Me.btnAdd.Text = "Add All"
        Me.btnAdd.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.btnAdd, "click here to select all records shown")
        Me.btnAdd.Visible = False
        '
        'RibbonButton2
        '
        Me.RibbonButton2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RibbonButton2.Image = My.Resources.Resources.exit40x40
        Me.RibbonButton2.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.RibbonButton2.IsFlat = True
        Me.RibbonButton2.IsPressed = False
        Me.RibbonButton2.Location = New System.Drawing.Point(889, 484)
        Me.RibbonButton2.Margin = New System.Windows.Forms.Padding(1)
        Me.RibbonButton2.Name = "RibbonButton2"
        Me.RibbonButton2.Padding = New System.Windows.Forms.Padding(2)
        Me.RibbonButton2.Size = New System.Drawing.Size(77, 76)
        Me.RibbonButton2.TabIndex = 25
        Me.RibbonButton2.Text = "Exit Application"
        Me.RibbonButton2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.toolTip.SetToolTip(Me.RibbonButton2, "click here to close the application.")
        '
        'DataGrid2
        '
        Me.DataGrid2.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.DataGrid2.ColumnInfo = "10,1,0,0,0,85,Columns:"
        Me.DataGrid2.Location = New System.Drawing.Point(16, 172)
        Me.DataGrid2.Name = "DataGrid2"
        Me.DataGrid2.Size = New System.Drawing.Size(943, 308)
        Me.DataGrid2.Styles = New C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("DataGrid2.Styles"))
        Me.DataGrid2.TabIndex = 20
        Me.DataGrid2.Visible = False
        '
        'PleaseWait
        '
        Me.PleaseWait.Font = New System.Drawing.Font("Microsoft Sans Serif", 25.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PleaseWait.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.PleaseWait.Location = New System.Drawing.Point(12, 147)
        Me.PleaseWait.Name = "PleaseWait"
        Me.PleaseWait.Size = New System.Drawing.Size(958, 336)
        Me.PleaseWait.TabIndex = 21
        Me.PleaseWait.Text = "Please wait... loading data"
        Me.PleaseWait.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.PleaseWait.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.CorporateLogo
        Me.PictureBox1.Location = New System.Drawing.Point(12, 488)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(87, 72)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 22
        Me.PictureBox1.TabStop = False
        '
        'mainform
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(976, 566)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.RibbonButton2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PleaseWait)
        Me.Controls.Add(Me.DataGrid2)
        Me.Controls.Add(Me.lblAppConfigDate)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.DescLabel)
        Me.Controls.Add(Me.DataGrid1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.CheckBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "mainform"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Capture System"
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.flxstatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.DataGrid2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub


End Class
