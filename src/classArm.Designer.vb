Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class classArm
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(classArm))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.tsslArmStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsslAngles = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsslPosition = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsslJoint = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsslXY = New System.Windows.Forms.ToolStripStatusLabel
        Me.butReset = New System.Windows.Forms.Button
        Me.timerUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.pbbArm = New System.Windows.Forms.PictureBox
        Me.butHome = New System.Windows.Forms.Button
        Me.butStop = New System.Windows.Forms.Button
        Me.rtbDynaParam = New System.Windows.Forms.RichTextBox
        Me.timerWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1.SuspendLayout()
        CType(Me.pbbArm, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslArmStatus, Me.tsslAngles, Me.tsslPosition, Me.tsslJoint, Me.tsslXY})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 793)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(572, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslArmStatus
        '
        Me.tsslArmStatus.AutoSize = False
        Me.tsslArmStatus.AutoToolTip = True
        Me.tsslArmStatus.Name = "tsslArmStatus"
        Me.tsslArmStatus.Size = New System.Drawing.Size(97, 17)
        Me.tsslArmStatus.Text = "--"
        Me.tsslArmStatus.ToolTipText = "Arm Status"
        '
        'tsslAngles
        '
        Me.tsslAngles.AutoSize = False
        Me.tsslAngles.AutoToolTip = True
        Me.tsslAngles.Name = "tsslAngles"
        Me.tsslAngles.Size = New System.Drawing.Size(107, 17)
        Me.tsslAngles.Text = "--"
        Me.tsslAngles.ToolTipText = "Orientation"
        '
        'tsslPosition
        '
        Me.tsslPosition.AutoSize = False
        Me.tsslPosition.Name = "tsslPosition"
        Me.tsslPosition.Size = New System.Drawing.Size(97, 17)
        Me.tsslPosition.Text = "  --  "
        '
        'tsslJoint
        '
        Me.tsslJoint.AutoSize = False
        Me.tsslJoint.Name = "tsslJoint"
        Me.tsslJoint.Size = New System.Drawing.Size(97, 17)
        Me.tsslJoint.Text = "  --  "
        '
        'tsslXY
        '
        Me.tsslXY.AutoSize = False
        Me.tsslXY.Name = "tsslXY"
        Me.tsslXY.Size = New System.Drawing.Size(97, 17)
        Me.tsslXY.Text = "  --  "
        '
        'butReset
        '
        Me.butReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butReset.Location = New System.Drawing.Point(250, 770)
        Me.butReset.Name = "butReset"
        Me.butReset.Size = New System.Drawing.Size(97, 23)
        Me.butReset.TabIndex = 9
        Me.butReset.Text = "Reset"
        Me.butReset.UseVisualStyleBackColor = True
        '
        'timerUpdate
        '
        Me.timerUpdate.Enabled = True
        '
        'pbbArm
        '
        Me.pbbArm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pbbArm.Location = New System.Drawing.Point(12, 12)
        Me.pbbArm.Name = "pbbArm"
        Me.pbbArm.Size = New System.Drawing.Size(535, 752)
        Me.pbbArm.TabIndex = 10
        Me.pbbArm.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbbArm, "Manual Control:  Right click to select joint.  Mouse wheel to adjust.  OR, click " & _
                "on desired gripper position.")
        '
        'butHome
        '
        Me.butHome.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butHome.Location = New System.Drawing.Point(353, 770)
        Me.butHome.Name = "butHome"
        Me.butHome.Size = New System.Drawing.Size(97, 23)
        Me.butHome.TabIndex = 11
        Me.butHome.Text = "Home"
        Me.butHome.UseVisualStyleBackColor = True
        '
        'butStop
        '
        Me.butStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butStop.Location = New System.Drawing.Point(456, 767)
        Me.butStop.Name = "butStop"
        Me.butStop.Size = New System.Drawing.Size(97, 23)
        Me.butStop.TabIndex = 12
        Me.butStop.Text = "STOP"
        Me.butStop.UseVisualStyleBackColor = True
        '
        'rtbDynaParam
        '
        Me.rtbDynaParam.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.rtbDynaParam.BackColor = System.Drawing.SystemColors.Control
        Me.rtbDynaParam.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbDynaParam.Location = New System.Drawing.Point(12, 687)
        Me.rtbDynaParam.Name = "rtbDynaParam"
        Me.rtbDynaParam.Size = New System.Drawing.Size(212, 77)
        Me.rtbDynaParam.TabIndex = 13
        Me.rtbDynaParam.Text = ""
        '
        'timerWatchDog
        '
        Me.timerWatchDog.Enabled = True
        Me.timerWatchDog.Interval = 5000
        '
        'classArm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(572, 815)
        Me.Controls.Add(Me.rtbDynaParam)
        Me.Controls.Add(Me.butStop)
        Me.Controls.Add(Me.butHome)
        Me.Controls.Add(Me.pbbArm)
        Me.Controls.Add(Me.butReset)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "classArm"
        Me.Text = "GotAnArm"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.pbbArm, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslAngles As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslArmStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents butReset As System.Windows.Forms.Button
    Friend WithEvents timerUpdate As System.Windows.Forms.Timer
    Friend WithEvents tsslPosition As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents pbbArm As System.Windows.Forms.PictureBox
    Friend WithEvents tsslXY As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslJoint As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents butHome As System.Windows.Forms.Button
    Friend WithEvents butStop As System.Windows.Forms.Button
    Friend WithEvents rtbDynaParam As System.Windows.Forms.RichTextBox
    Friend WithEvents timerWatchDog As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
End Namespace
