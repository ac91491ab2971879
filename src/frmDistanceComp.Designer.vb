Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDistanceComp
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
        Me.updnCoeff_x2 = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.updnCoeff_x1 = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.updnCoeff_x0 = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.updnTestDistance = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblSentDistance = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        CType(Me.updnCoeff_x2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnCoeff_x1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnCoeff_x0, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnTestDistance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'updnCoeff_x2
        '
        Me.updnCoeff_x2.DecimalPlaces = 6
        Me.updnCoeff_x2.Increment = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.updnCoeff_x2.Location = New System.Drawing.Point(160, 12)
        Me.updnCoeff_x2.Maximum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updnCoeff_x2.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.updnCoeff_x2.Name = "updnCoeff_x2"
        Me.updnCoeff_x2.Size = New System.Drawing.Size(80, 20)
        Me.updnCoeff_x2.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(140, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "x2  (per distance squared)"
        '
        'updnCoeff_x1
        '
        Me.updnCoeff_x1.DecimalPlaces = 4
        Me.updnCoeff_x1.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.updnCoeff_x1.Location = New System.Drawing.Point(160, 40)
        Me.updnCoeff_x1.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.updnCoeff_x1.Minimum = New Decimal(New Integer() {10, 0, 0, -2147483648})
        Me.updnCoeff_x1.Name = "updnCoeff_x1"
        Me.updnCoeff_x1.Size = New System.Drawing.Size(80, 20)
        Me.updnCoeff_x1.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(140, 13)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "x1"
        '
        'updnCoeff_x0
        '
        Me.updnCoeff_x0.DecimalPlaces = 2
        Me.updnCoeff_x0.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.updnCoeff_x0.Location = New System.Drawing.Point(160, 68)
        Me.updnCoeff_x0.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.updnCoeff_x0.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.updnCoeff_x0.Name = "updnCoeff_x0"
        Me.updnCoeff_x0.Size = New System.Drawing.Size(80, 20)
        Me.updnCoeff_x0.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(140, 13)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "x0  (map units)"
        '
        'updnTestDistance
        '
        Me.updnTestDistance.Location = New System.Drawing.Point(160, 110)
        Me.updnTestDistance.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnTestDistance.Name = "updnTestDistance"
        Me.updnTestDistance.Size = New System.Drawing.Size(80, 20)
        Me.updnTestDistance.TabIndex = 3
        Me.updnTestDistance.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(140, 13)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "Test: commanded distance"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 140)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(140, 13)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "         is sent to the bot as"
        '
        'lblSentDistance
        '
        Me.lblSentDistance.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSentDistance.Location = New System.Drawing.Point(160, 138)
        Me.lblSentDistance.Name = "lblSentDistance"
        Me.lblSentDistance.Size = New System.Drawing.Size(80, 20)
        Me.lblSentDistance.TabIndex = 25
        '
        'OK_Button
        '
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLight
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.OK_Button.Location = New System.Drawing.Point(100, 176)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 4
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'Cancel_Button
        '
        Me.Cancel_Button.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Cancel_Button.Location = New System.Drawing.Point(173, 176)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 5
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = False
        '
        'frmDistanceComp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(252, 211)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.lblSentDistance)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.updnCoeff_x2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.updnCoeff_x1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.updnCoeff_x0)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.updnTestDistance)
        Me.Controls.Add(Me.Label4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmDistanceComp"
        Me.ShowInTaskbar = False
        Me.Text = "Distance Compensation"
        CType(Me.updnCoeff_x2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnCoeff_x1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnCoeff_x0, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnTestDistance, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents updnCoeff_x2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents updnCoeff_x1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents updnCoeff_x0 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents updnTestDistance As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblSentDistance As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
End Namespace
