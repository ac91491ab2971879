Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVideo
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVideo))
        Me.message_bar1 = New System.Windows.Forms.Label()
        Me.MenuStrip2 = New System.Windows.Forms.MenuStrip()
        Me.fileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.exitToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCamera1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVidSelectComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuResolutionSelectComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuFOV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCameraOffsetDegrees = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFaceRecognition = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableFaceRecognition = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrainPhoto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrainWebcam = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIdentify = New System.Windows.Forms.ToolStripMenuItem()
        Me.picVideo = New System.Windows.Forms.PictureBox()
        Me.timerFrameCapture = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip2.SuspendLayout()
        CType(Me.picVideo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'message_bar1
        '
        Me.message_bar1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.message_bar1.AutoSize = True
        Me.message_bar1.Location = New System.Drawing.Point(21, 497)
        Me.message_bar1.Name = "message_bar1"
        Me.message_bar1.Size = New System.Drawing.Size(50, 13)
        Me.message_bar1.TabIndex = 1
        Me.message_bar1.Text = "Message"
        '
        'MenuStrip2
        '
        Me.MenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileToolStripMenuItem1, Me.mnuCamera1, Me.mnuFaceRecognition})
        Me.MenuStrip2.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip2.Name = "MenuStrip2"
        Me.MenuStrip2.Size = New System.Drawing.Size(729, 24)
        Me.MenuStrip2.TabIndex = 2
        Me.MenuStrip2.Text = "MenuStrip2"
        '
        'fileToolStripMenuItem1
        '
        Me.fileToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.exitToolStripMenuItem4})
        Me.fileToolStripMenuItem1.Name = "fileToolStripMenuItem1"
        Me.fileToolStripMenuItem1.Size = New System.Drawing.Size(37, 20)
        Me.fileToolStripMenuItem1.Text = "&File"
        '
        'exitToolStripMenuItem4
        '
        Me.exitToolStripMenuItem4.Name = "exitToolStripMenuItem4"
        Me.exitToolStripMenuItem4.Size = New System.Drawing.Size(92, 22)
        Me.exitToolStripMenuItem4.Text = "&Exit"
        '
        'mnuCamera1
        '
        Me.mnuCamera1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVidSelectComboBox, Me.mnuResolutionSelectComboBox, Me.mnuFOV, Me.mnuCameraOffsetDegrees})
        Me.mnuCamera1.Name = "mnuCamera1"
        Me.mnuCamera1.Size = New System.Drawing.Size(60, 20)
        Me.mnuCamera1.Text = "&Camera"
        '
        'mnuVidSelectComboBox
        '
        Me.mnuVidSelectComboBox.Name = "mnuVidSelectComboBox"
        Me.mnuVidSelectComboBox.Size = New System.Drawing.Size(171, 23)
        '
        'mnuResolutionSelectComboBox
        '
        Me.mnuResolutionSelectComboBox.Name = "mnuResolutionSelectComboBox"
        Me.mnuResolutionSelectComboBox.Size = New System.Drawing.Size(171, 23)
        '
        'mnuFOV
        '
        Me.mnuFOV.Name = "mnuFOV"
        Me.mnuFOV.Size = New System.Drawing.Size(231, 22)
        Me.mnuFOV.Text = "Field Of View"
        '
        'mnuCameraOffsetDegrees
        '
        Me.mnuCameraOffsetDegrees.Name = "mnuCameraOffsetDegrees"
        Me.mnuCameraOffsetDegrees.Size = New System.Drawing.Size(231, 22)
        Me.mnuCameraOffsetDegrees.Text = "Camera Offset Degrees"
        '
        'mnuFaceRecognition
        '
        Me.mnuFaceRecognition.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEnableFaceRecognition, Me.mnuTrainPhoto, Me.mnuTrainWebcam, Me.mnuIdentify})
        Me.mnuFaceRecognition.Name = "mnuFaceRecognition"
        Me.mnuFaceRecognition.Size = New System.Drawing.Size(110, 20)
        Me.mnuFaceRecognition.Text = "Face Recognition"
        '
        'mnuEnableFaceRecognition
        '
        Me.mnuEnableFaceRecognition.Name = "mnuEnableFaceRecognition"
        Me.mnuEnableFaceRecognition.Size = New System.Drawing.Size(180, 22)
        Me.mnuEnableFaceRecognition.Text = "Enable"
        '
        'mnuTrainPhoto
        '
        Me.mnuTrainPhoto.Name = "mnuTrainPhoto"
        Me.mnuTrainPhoto.Size = New System.Drawing.Size(180, 22)
        Me.mnuTrainPhoto.Text = "Train Photo"
        '
        'mnuTrainWebcam
        '
        Me.mnuTrainWebcam.Name = "mnuTrainWebcam"
        Me.mnuTrainWebcam.Size = New System.Drawing.Size(180, 22)
        Me.mnuTrainWebcam.Text = "Train Webcam"
        '
        'mnuIdentify
        '
        Me.mnuIdentify.Name = "mnuIdentify"
        Me.mnuIdentify.Size = New System.Drawing.Size(180, 22)
        Me.mnuIdentify.Text = "Identify"
        Me.mnuIdentify.ToolTipText = "Assign names to unidentified faces"
        '
        'picVideo
        '
        Me.picVideo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.picVideo.Cursor = System.Windows.Forms.Cursors.Default
        Me.picVideo.Location = New System.Drawing.Point(24, 27)
        Me.picVideo.Name = "picVideo"
        Me.picVideo.Size = New System.Drawing.Size(674, 467)
        Me.picVideo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picVideo.TabIndex = 0
        Me.picVideo.TabStop = False
        '
        'frmVideo
        '
        Me.ClientSize = New System.Drawing.Size(729, 518)
        Me.Controls.Add(Me.message_bar1)
        Me.Controls.Add(Me.picVideo)
        Me.Controls.Add(Me.MenuStrip2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip2
        Me.Name = "frmVideo"
        Me.ShowInTaskbar = False
        Me.Text = "Video"
        Me.MenuStrip2.ResumeLayout(False)
        Me.MenuStrip2.PerformLayout()
        CType(Me.picVideo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TrainToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuCamera As ToolStripMenuItem
    Friend WithEvents image_PICBX As PictureBox
    Friend WithEvents message_bar As Label
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents picVideo As PictureBox
    Friend WithEvents message_bar1 As Label
    Friend WithEvents MenuStrip2 As MenuStrip
    Friend WithEvents fileToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents exitToolStripMenuItem4 As ToolStripMenuItem
    Friend WithEvents mnuFaceRecognition As ToolStripMenuItem
    Friend WithEvents mnuCamera1 As ToolStripMenuItem
    Friend WithEvents mnuVidSelectComboBox As ToolStripComboBox
    Friend WithEvents mnuFOV As ToolStripMenuItem
    Friend WithEvents mnuEnableFaceRecognition As ToolStripMenuItem
    Friend WithEvents mnuTrainPhoto As ToolStripMenuItem
    Friend WithEvents mnuTrainWebcam As ToolStripMenuItem
    Friend WithEvents mnuResolutionSelectComboBox As ToolStripComboBox
    Friend WithEvents mnuCameraOffsetDegrees As ToolStripMenuItem
    Friend WithEvents timerFrameCapture As Timer
    Friend WithEvents mnuIdentify As ToolStripMenuItem
End Class
End Namespace
