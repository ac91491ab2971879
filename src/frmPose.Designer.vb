Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPose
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
        Me.updnLocationX = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.updnLocationY = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.updnUncertaintyX = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.updnUncertaintyY = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.updnOrientation = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.updnOrientationUncertainty = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.timerPoseUpdate = New System.Windows.Forms.Timer(Me.components)
        CType(Me.updnLocationX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnLocationY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnUncertaintyX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnUncertaintyY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOrientationUncertainty, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'updnLocationX
        '
        Me.updnLocationX.BackColor = System.Drawing.Color.LightYellow
        Me.updnLocationX.Location = New System.Drawing.Point(110, 12)
        Me.updnLocationX.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.updnLocationX.Name = "updnLocationX"
        Me.updnLocationX.Size = New System.Drawing.Size(55, 20)
        Me.updnLocationX.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Location          X"
        '
        'updnLocationY
        '
        Me.updnLocationY.BackColor = System.Drawing.Color.LightYellow
        Me.updnLocationY.Location = New System.Drawing.Point(190, 12)
        Me.updnLocationY.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.updnLocationY.Name = "updnLocationY"
        Me.updnLocationY.Size = New System.Drawing.Size(55, 20)
        Me.updnLocationY.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(167, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(24, 13)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = " Y"
        '
        'updnUncertaintyX
        '
        Me.updnUncertaintyX.Location = New System.Drawing.Point(110, 40)
        Me.updnUncertaintyX.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.updnUncertaintyX.Name = "updnUncertaintyX"
        Me.updnUncertaintyX.Size = New System.Drawing.Size(55, 20)
        Me.updnUncertaintyX.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 42)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 13)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "Uncertainty      X"
        '
        'updnUncertaintyY
        '
        Me.updnUncertaintyY.Location = New System.Drawing.Point(190, 40)
        Me.updnUncertaintyY.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.updnUncertaintyY.Name = "updnUncertaintyY"
        Me.updnUncertaintyY.Size = New System.Drawing.Size(55, 20)
        Me.updnUncertaintyY.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(167, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(24, 13)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = " Y"
        '
        'updnOrientation
        '
        Me.updnOrientation.BackColor = System.Drawing.Color.LightYellow
        Me.updnOrientation.Location = New System.Drawing.Point(110, 68)
        Me.updnOrientation.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.updnOrientation.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.updnOrientation.Name = "updnOrientation"
        Me.updnOrientation.Size = New System.Drawing.Size(55, 20)
        Me.updnOrientation.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 70)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 13)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "Orientation"
        '
        'updnOrientationUncertainty
        '
        Me.updnOrientationUncertainty.Location = New System.Drawing.Point(190, 68)
        Me.updnOrientationUncertainty.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.updnOrientationUncertainty.Name = "updnOrientationUncertainty"
        Me.updnOrientationUncertainty.Size = New System.Drawing.Size(55, 20)
        Me.updnOrientationUncertainty.TabIndex = 6
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(167, 70)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(24, 13)
        Me.Label6.TabIndex = 25
        Me.Label6.Text = " +/-"
        '
        'OK_Button
        '
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLight
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.OK_Button.Location = New System.Drawing.Point(190, 104)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(55, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'timerPoseUpdate
        '
        Me.timerPoseUpdate.Enabled = True
        Me.timerPoseUpdate.Interval = 250
        '
        'frmPose
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(260, 139)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.updnLocationX)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.updnLocationY)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.updnUncertaintyX)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.updnUncertaintyY)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.updnOrientation)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.updnOrientationUncertainty)
        Me.Controls.Add(Me.Label6)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmPose"
        Me.ShowInTaskbar = False
        Me.Text = "Bot Pose"
        CType(Me.updnLocationX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnLocationY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnUncertaintyX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnUncertaintyY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOrientationUncertainty, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents updnLocationX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents updnLocationY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents updnUncertaintyX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents updnUncertaintyY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents updnOrientation As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents updnOrientationUncertainty As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents timerPoseUpdate As System.Windows.Forms.Timer
End Class
End Namespace
