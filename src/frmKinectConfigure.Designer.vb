Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class classScanner
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(classScanner))
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.updnOffsetY = New System.Windows.Forms.NumericUpDown()
        Me.updnOffsetX = New System.Windows.Forms.NumericUpDown()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.sliderKinectRangeCalibrate = New System.Windows.Forms.TrackBar()
        Me.chkContinuous = New System.Windows.Forms.CheckBox()
        Me.sliderKinectDepthCurveAdjust = New System.Windows.Forms.TrackBar()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslKinectStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.proSndDirection = New System.Windows.Forms.ProgressBar()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.proY = New System.Windows.Forms.ProgressBar()
        Me.proZ = New System.Windows.Forms.ProgressBar()
        Me.proX = New System.Windows.Forms.ProgressBar()
        Me.chkShowData = New System.Windows.Forms.CheckBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBeams = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuComboBoxBeams = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuDefaultElevation = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.sliderKinectRangeCalibrate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sliderKinectDepthCurveAdjust, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.OK_Button.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.OK_Button.FlatAppearance.BorderSize = 3
        Me.OK_Button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
        Me.OK_Button.Location = New System.Drawing.Point(205, 421)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 88
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Cancel_Button.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.Cancel_Button.FlatAppearance.BorderSize = 3
        Me.Cancel_Button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
        Me.Cancel_Button.Location = New System.Drawing.Point(126, 421)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 89
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = False
        '
        'updnOffsetY
        '
        Me.updnOffsetY.Location = New System.Drawing.Point(89, 38)
        Me.updnOffsetY.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.updnOffsetY.Name = "updnOffsetY"
        Me.updnOffsetY.Size = New System.Drawing.Size(49, 20)
        Me.updnOffsetY.TabIndex = 92
        '
        'updnOffsetX
        '
        Me.updnOffsetX.Location = New System.Drawing.Point(25, 38)
        Me.updnOffsetX.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.updnOffsetX.Name = "updnOffsetX"
        Me.updnOffsetX.Size = New System.Drawing.Size(49, 20)
        Me.updnOffsetX.TabIndex = 91
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Controls.Add(Me.updnOffsetY)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.updnOffsetX)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Location = New System.Drawing.Point(42, 28)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(164, 71)
        Me.Panel1.TabIndex = 93
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label3.Location = New System.Drawing.Point(22, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Offset X"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label4.Location = New System.Drawing.Point(85, 15)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Offset Y"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(105, 137)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(83, 13)
        Me.Label5.TabIndex = 95
        Me.Label5.Text = "Range Calibrate"
        '
        'sliderKinectRangeCalibrate
        '
        Me.sliderKinectRangeCalibrate.LargeChange = 1
        Me.sliderKinectRangeCalibrate.Location = New System.Drawing.Point(60, 105)
        Me.sliderKinectRangeCalibrate.Maximum = 110
        Me.sliderKinectRangeCalibrate.Minimum = 90
        Me.sliderKinectRangeCalibrate.Name = "sliderKinectRangeCalibrate"
        Me.sliderKinectRangeCalibrate.Size = New System.Drawing.Size(185, 45)
        Me.sliderKinectRangeCalibrate.TabIndex = 94
        Me.sliderKinectRangeCalibrate.Value = 100
        '
        'chkContinuous
        '
        Me.chkContinuous.AutoSize = True
        Me.chkContinuous.Location = New System.Drawing.Point(14, 248)
        Me.chkContinuous.Name = "chkContinuous"
        Me.chkContinuous.Size = New System.Drawing.Size(107, 17)
        Me.chkContinuous.TabIndex = 100
        Me.chkContinuous.Text = "Continuous Scan"
        Me.chkContinuous.UseVisualStyleBackColor = True
        '
        'sliderKinectDepthCurveAdjust
        '
        Me.sliderKinectDepthCurveAdjust.LargeChange = 1
        Me.sliderKinectDepthCurveAdjust.Location = New System.Drawing.Point(67, 173)
        Me.sliderKinectDepthCurveAdjust.Maximum = 140
        Me.sliderKinectDepthCurveAdjust.Minimum = 60
        Me.sliderKinectDepthCurveAdjust.Name = "sliderKinectDepthCurveAdjust"
        Me.sliderKinectDepthCurveAdjust.Size = New System.Drawing.Size(164, 45)
        Me.sliderKinectDepthCurveAdjust.TabIndex = 101
        Me.sliderKinectDepthCurveAdjust.Value = 100
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(105, 205)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 13)
        Me.Label6.TabIndex = 102
        Me.Label6.Text = "Curve Adjust"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslKinectStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 447)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(304, 22)
        Me.StatusStrip1.TabIndex = 105
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslKinectStatus
        '
        Me.tsslKinectStatus.AutoSize = False
        Me.tsslKinectStatus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsslKinectStatus.Name = "tsslKinectStatus"
        Me.tsslKinectStatus.Size = New System.Drawing.Size(122, 17)
        Me.tsslKinectStatus.Text = "Status"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 290)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 114
        Me.Label1.Text = "Sound Direction"
        Me.Label1.Visible = False
        '
        'proSndDirection
        '
        Me.proSndDirection.Location = New System.Drawing.Point(21, 306)
        Me.proSndDirection.Name = "proSndDirection"
        Me.proSndDirection.Size = New System.Drawing.Size(100, 23)
        Me.proSndDirection.TabIndex = 113
        Me.proSndDirection.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(29, 342)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(80, 13)
        Me.Label7.TabIndex = 112
        Me.Label7.Text = "Accelerometers"
        Me.Label7.Visible = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(1, 426)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(17, 13)
        Me.Label8.TabIndex = 111
        Me.Label8.Text = " Z"
        Me.Label8.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(1, 397)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(14, 13)
        Me.Label9.TabIndex = 110
        Me.Label9.Text = "Y"
        Me.Label9.Visible = False
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(1, 369)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(14, 13)
        Me.Label10.TabIndex = 109
        Me.Label10.Text = "X"
        Me.Label10.Visible = False
        '
        'proY
        '
        Me.proY.Location = New System.Drawing.Point(21, 387)
        Me.proY.Maximum = 200
        Me.proY.Name = "proY"
        Me.proY.Size = New System.Drawing.Size(100, 23)
        Me.proY.TabIndex = 108
        Me.proY.Visible = False
        '
        'proZ
        '
        Me.proZ.Location = New System.Drawing.Point(21, 416)
        Me.proZ.Maximum = 200
        Me.proZ.Name = "proZ"
        Me.proZ.Size = New System.Drawing.Size(100, 23)
        Me.proZ.TabIndex = 107
        Me.proZ.Visible = False
        '
        'proX
        '
        Me.proX.Location = New System.Drawing.Point(21, 358)
        Me.proX.Maximum = 200
        Me.proX.Name = "proX"
        Me.proX.Size = New System.Drawing.Size(100, 23)
        Me.proX.TabIndex = 106
        Me.proX.Visible = False
        '
        'chkShowData
        '
        Me.chkShowData.AutoSize = True
        Me.chkShowData.Location = New System.Drawing.Point(12, 225)
        Me.chkShowData.Name = "chkShowData"
        Me.chkShowData.Size = New System.Drawing.Size(79, 17)
        Me.chkShowData.TabIndex = 115
        Me.chkShowData.Text = "Show Data"
        Me.chkShowData.UseVisualStyleBackColor = True
        Me.chkShowData.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(304, 24)
        Me.MenuStrip1.TabIndex = 119
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBeams, Me.mnuDefaultElevation})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'mnuBeams
        '
        Me.mnuBeams.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuComboBoxBeams})
        Me.mnuBeams.Name = "mnuBeams"
        Me.mnuBeams.Size = New System.Drawing.Size(163, 22)
        Me.mnuBeams.Text = "Beams"
        '
        'mnuComboBoxBeams
        '
        Me.mnuComboBoxBeams.Items.AddRange(New Object() {"16", "32", "64", "128"})
        Me.mnuComboBoxBeams.Name = "mnuComboBoxBeams"
        Me.mnuComboBoxBeams.Size = New System.Drawing.Size(121, 23)
        '
        'mnuDefaultElevation
        '
        Me.mnuDefaultElevation.Name = "mnuDefaultElevation"
        Me.mnuDefaultElevation.Size = New System.Drawing.Size(163, 22)
        Me.mnuDefaultElevation.Text = "Default Elevation"
        '
        'classScanner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(304, 469)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.chkShowData)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.proSndDirection)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.proY)
        Me.Controls.Add(Me.proZ)
        Me.Controls.Add(Me.proX)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.sliderKinectDepthCurveAdjust)
        Me.Controls.Add(Me.chkContinuous)
        Me.Controls.Add(Me.sliderKinectRangeCalibrate)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "classScanner"
        Me.ShowInTaskbar = False
        Me.Text = "Kinect Configuration"
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.sliderKinectRangeCalibrate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sliderKinectDepthCurveAdjust, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents updnOffsetY As System.Windows.Forms.NumericUpDown
    Friend WithEvents updnOffsetX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents sliderKinectRangeCalibrate As System.Windows.Forms.TrackBar
    Friend WithEvents chkContinuous As System.Windows.Forms.CheckBox
    Friend WithEvents sliderKinectDepthCurveAdjust As System.Windows.Forms.TrackBar
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslKinectStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents proSndDirection As System.Windows.Forms.ProgressBar
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents proY As System.Windows.Forms.ProgressBar
    Friend WithEvents proZ As System.Windows.Forms.ProgressBar
    Friend WithEvents proX As System.Windows.Forms.ProgressBar
    Friend WithEvents chkShowData As System.Windows.Forms.CheckBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBeams As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDefaultElevation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuComboBoxBeams As System.Windows.Forms.ToolStripComboBox
End Class
End Namespace
