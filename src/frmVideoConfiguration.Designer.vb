Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVideoConfiguration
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVideoConfiguration))
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.updnOffsetY = New System.Windows.Forms.NumericUpDown
        Me.Label3 = New System.Windows.Forms.Label
        Me.updnOffsetX = New System.Windows.Forms.NumericUpDown
        Me.Label4 = New System.Windows.Forms.Label
        Me.picRF_XY_Offset = New System.Windows.Forms.PictureBox
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.OK_Button = New System.Windows.Forms.Button
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.tsslScannerStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.mnuCamera = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuResolution = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFOV = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLandmarks = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMisc = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuVisualLocalizationTime = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEnableRCC = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEnableGotAGlyph = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCameraOffsetDegrees = New System.Windows.Forms.ToolStripMenuItem
        Me.Panel1.SuspendLayout()
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRF_XY_Offset, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Controls.Add(Me.updnOffsetY)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.updnOffsetX)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Location = New System.Drawing.Point(44, 244)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(164, 71)
        Me.Panel1.TabIndex = 94
        '
        'updnOffsetY
        '
        Me.updnOffsetY.BackColor = System.Drawing.SystemColors.ControlLight
        Me.updnOffsetY.Location = New System.Drawing.Point(89, 38)
        Me.updnOffsetY.Maximum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.updnOffsetY.Name = "updnOffsetY"
        Me.updnOffsetY.Size = New System.Drawing.Size(49, 20)
        Me.updnOffsetY.TabIndex = 92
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
        'updnOffsetX
        '
        Me.updnOffsetX.Location = New System.Drawing.Point(25, 38)
        Me.updnOffsetX.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.updnOffsetX.Name = "updnOffsetX"
        Me.updnOffsetX.Size = New System.Drawing.Size(49, 20)
        Me.updnOffsetX.TabIndex = 91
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
        'picRF_XY_Offset
        '
        Me.picRF_XY_Offset.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.picRF_XY_Offset.Image = CType(resources.GetObject("picRF_XY_Offset.Image"), System.Drawing.Image)
        Me.picRF_XY_Offset.InitialImage = CType(resources.GetObject("picRF_XY_Offset.InitialImage"), System.Drawing.Image)
        Me.picRF_XY_Offset.Location = New System.Drawing.Point(27, 27)
        Me.picRF_XY_Offset.Name = "picRF_XY_Offset"
        Me.picRF_XY_Offset.Size = New System.Drawing.Size(199, 195)
        Me.picRF_XY_Offset.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picRF_XY_Offset.TabIndex = 121
        Me.picRF_XY_Offset.TabStop = False
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Cancel_Button.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.Cancel_Button.FlatAppearance.BorderSize = 3
        Me.Cancel_Button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
        Me.Cancel_Button.Location = New System.Drawing.Point(90, 382)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 123
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = False
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.OK_Button.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.OK_Button.FlatAppearance.BorderSize = 3
        Me.OK_Button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
        Me.OK_Button.Location = New System.Drawing.Point(169, 382)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 122
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslScannerStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 425)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(276, 22)
        Me.StatusStrip1.TabIndex = 124
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslScannerStatus
        '
        Me.tsslScannerStatus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsslScannerStatus.Name = "tsslScannerStatus"
        Me.tsslScannerStatus.Size = New System.Drawing.Size(39, 17)
        Me.tsslScannerStatus.Text = "Status"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCamera, Me.mnuLandmarks, Me.mnuMisc})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(276, 24)
        Me.MenuStrip1.TabIndex = 125
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuCamera
        '
        Me.mnuCamera.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuResolution, Me.mnuFOV, Me.mnuCameraOffsetDegrees})
        Me.mnuCamera.Name = "mnuCamera"
        Me.mnuCamera.Size = New System.Drawing.Size(60, 20)
        Me.mnuCamera.Text = "Camera"
        '
        'mnuResolution
        '
        Me.mnuResolution.Name = "mnuResolution"
        Me.mnuResolution.Size = New System.Drawing.Size(195, 22)
        Me.mnuResolution.Text = "Resolution"
        '
        'mnuFOV
        '
        Me.mnuFOV.Name = "mnuFOV"
        Me.mnuFOV.Size = New System.Drawing.Size(195, 22)
        Me.mnuFOV.Text = "FOV"
        '
        'mnuLandmarks
        '
        Me.mnuLandmarks.Name = "mnuLandmarks"
        Me.mnuLandmarks.Size = New System.Drawing.Size(77, 20)
        Me.mnuLandmarks.Text = "Landmarks"
        '
        'mnuMisc
        '
        Me.mnuMisc.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVisualLocalizationTime, Me.mnuEnableRCC, Me.mnuEnableGotAGlyph})
        Me.mnuMisc.Name = "mnuMisc"
        Me.mnuMisc.Size = New System.Drawing.Size(44, 20)
        Me.mnuMisc.Text = "Misc"
        '
        'mnuVisualLocalizationTime
        '
        Me.mnuVisualLocalizationTime.Name = "mnuVisualLocalizationTime"
        Me.mnuVisualLocalizationTime.Size = New System.Drawing.Size(201, 22)
        Me.mnuVisualLocalizationTime.Text = "Visual Localization Time"
        '
        'mnuEnableRCC
        '
        Me.mnuEnableRCC.Name = "mnuEnableRCC"
        Me.mnuEnableRCC.Size = New System.Drawing.Size(201, 22)
        Me.mnuEnableRCC.Text = "Enable RCC"
        '
        'mnuEnableGotAGlyph
        '
        Me.mnuEnableGotAGlyph.Name = "mnuEnableGotAGlyph"
        Me.mnuEnableGotAGlyph.Size = New System.Drawing.Size(201, 22)
        Me.mnuEnableGotAGlyph.Text = "Enable GotAGlyph"
        '
        'mnuCameraOffsetDegrees
        '
        Me.mnuCameraOffsetDegrees.Name = "mnuCameraOffsetDegrees"
        Me.mnuCameraOffsetDegrees.Size = New System.Drawing.Size(195, 22)
        Me.mnuCameraOffsetDegrees.Text = "Camera Offset Degrees"
        '
        'frmVideoConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(276, 447)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.picRF_XY_Offset)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmVideoConfiguration"
        Me.Text = "Video Configuration"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRF_XY_Offset, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents updnOffsetY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents updnOffsetX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents picRF_XY_Offset As System.Windows.Forms.PictureBox
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslScannerStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuCamera As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLandmarks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMisc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVisualLocalizationTime As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResolution As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFOV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableRCC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableGotAGlyph As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCameraOffsetDegrees As System.Windows.Forms.ToolStripMenuItem
End Class
End Namespace
