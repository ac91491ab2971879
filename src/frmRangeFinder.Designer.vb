Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRangeFinder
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
        Me.updnFinderNumber = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.updnOffsetX = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.updnOffsetY = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.updnOrientation = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.updnMaxRange = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.updnCalibrate = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.updnKnownDistance = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkEnable = New System.Windows.Forms.CheckBox()
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtReading = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtRange = New System.Windows.Forms.TextBox()
        Me.btnRead = New System.Windows.Forms.Button()
        Me.btnCalibrate = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        CType(Me.updnFinderNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnMaxRange, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnCalibrate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnKnownDistance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'updnFinderNumber
        '
        Me.updnFinderNumber.Location = New System.Drawing.Point(130, 12)
        Me.updnFinderNumber.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.updnFinderNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updnFinderNumber.Name = "updnFinderNumber"
        Me.updnFinderNumber.Size = New System.Drawing.Size(55, 20)
        Me.updnFinderNumber.TabIndex = 0
        Me.updnFinderNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 13)
        Me.Label1.TabIndex = 41
        Me.Label1.Text = "Range finder"
        '
        'updnOffsetX
        '
        Me.updnOffsetX.Location = New System.Drawing.Point(130, 70)
        Me.updnOffsetX.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnOffsetX.Minimum = New Decimal(New Integer() {1000, 0, 0, -2147483648})
        Me.updnOffsetX.Name = "updnOffsetX"
        Me.updnOffsetX.Size = New System.Drawing.Size(55, 20)
        Me.updnOffsetX.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(110, 13)
        Me.Label2.TabIndex = 42
        Me.Label2.Text = "Offset (cells)  forward"
        '
        'updnOffsetY
        '
        Me.updnOffsetY.Location = New System.Drawing.Point(215, 70)
        Me.updnOffsetY.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnOffsetY.Minimum = New Decimal(New Integer() {1000, 0, 0, -2147483648})
        Me.updnOffsetY.Name = "updnOffsetY"
        Me.updnOffsetY.Size = New System.Drawing.Size(55, 20)
        Me.updnOffsetY.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(190, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(110, 13)
        Me.Label3.TabIndex = 43
        Me.Label3.Text = " left"
        '
        'updnOrientation
        '
        Me.updnOrientation.Location = New System.Drawing.Point(130, 98)
        Me.updnOrientation.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        Me.updnOrientation.Minimum = New Decimal(New Integer() {180, 0, 0, -2147483648})
        Me.updnOrientation.Name = "updnOrientation"
        Me.updnOrientation.Size = New System.Drawing.Size(55, 20)
        Me.updnOrientation.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 100)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(110, 13)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "Orientation (+ = left)"
        '
        'updnMaxRange
        '
        Me.updnMaxRange.Location = New System.Drawing.Point(130, 126)
        Me.updnMaxRange.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.updnMaxRange.Name = "updnMaxRange"
        Me.updnMaxRange.Size = New System.Drawing.Size(55, 20)
        Me.updnMaxRange.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 128)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(110, 13)
        Me.Label5.TabIndex = 45
        Me.Label5.Text = "Max range (map units)"
        '
        'updnCalibrate
        '
        Me.updnCalibrate.Location = New System.Drawing.Point(130, 154)
        Me.updnCalibrate.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.updnCalibrate.Name = "updnCalibrate"
        Me.updnCalibrate.Size = New System.Drawing.Size(55, 20)
        Me.updnCalibrate.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 156)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(110, 13)
        Me.Label6.TabIndex = 46
        Me.Label6.Text = "Calibration (reading x cm)"
        '
        'updnKnownDistance
        '
        Me.updnKnownDistance.Location = New System.Drawing.Point(130, 216)
        Me.updnKnownDistance.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.updnKnownDistance.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.updnKnownDistance.Name = "updnKnownDistance"
        Me.updnKnownDistance.Size = New System.Drawing.Size(55, 20)
        Me.updnKnownDistance.TabIndex = 6
        Me.updnKnownDistance.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 218)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(110, 13)
        Me.Label7.TabIndex = 47
        Me.Label7.Text = "Obstacle at (cm)"
        '
        'chkEnable
        '
        Me.chkEnable.AutoSize = True
        Me.chkEnable.Text = "Enabled"
        Me.chkEnable.Location = New System.Drawing.Point(200, 14)
        Me.chkEnable.Name = "chkEnable"
        Me.chkEnable.Size = New System.Drawing.Size(70, 17)
        Me.chkEnable.TabIndex = 7
        '
        'cboType
        '
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.FormattingEnabled = True
        Me.cboType.Items.AddRange(New Object() {"Set from outside (API)", "ER1 analog input"})
        Me.cboType.Location = New System.Drawing.Point(130, 42)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(140, 21)
        Me.cboType.TabIndex = 8
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 44)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(110, 13)
        Me.Label8.TabIndex = 48
        Me.Label8.Text = "Type"
        '
        'txtReading
        '
        Me.txtReading.ReadOnly = True
        Me.txtReading.TabStop = False
        Me.txtReading.Location = New System.Drawing.Point(130, 184)
        Me.txtReading.Name = "txtReading"
        Me.txtReading.Size = New System.Drawing.Size(55, 20)
        Me.txtReading.TabIndex = 9
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 186)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(110, 13)
        Me.Label9.TabIndex = 49
        Me.Label9.Text = "Reading, range"
        '
        'txtRange
        '
        Me.txtRange.ReadOnly = True
        Me.txtRange.TabStop = False
        Me.txtRange.Location = New System.Drawing.Point(190, 184)
        Me.txtRange.Name = "txtRange"
        Me.txtRange.Size = New System.Drawing.Size(50, 20)
        Me.txtRange.TabIndex = 10
        '
        'btnRead
        '
        Me.btnRead.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnRead.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnRead.UseVisualStyleBackColor = False
        Me.btnRead.Text = "Read"
        Me.btnRead.Location = New System.Drawing.Point(245, 182)
        Me.btnRead.Name = "btnRead"
        Me.btnRead.Size = New System.Drawing.Size(60, 23)
        Me.btnRead.TabIndex = 11
        '
        'btnCalibrate
        '
        Me.btnCalibrate.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnCalibrate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnCalibrate.UseVisualStyleBackColor = False
        Me.btnCalibrate.Text = "Calibrate"
        Me.btnCalibrate.Location = New System.Drawing.Point(190, 214)
        Me.btnCalibrate.Name = "btnCalibrate"
        Me.btnCalibrate.Size = New System.Drawing.Size(115, 23)
        Me.btnCalibrate.TabIndex = 12
        '
        'OK_Button
        '
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLight
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.OK_Button.UseVisualStyleBackColor = False
        Me.OK_Button.Text = "OK"
        Me.OK_Button.Location = New System.Drawing.Point(238, 252)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 13
        '
        'frmRangeFinder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(317, 287)
        Me.Controls.Add(Me.updnFinderNumber)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.updnOffsetX)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.updnOffsetY)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.updnOrientation)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.updnMaxRange)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.updnCalibrate)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.updnKnownDistance)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.chkEnable)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtReading)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtRange)
        Me.Controls.Add(Me.btnRead)
        Me.Controls.Add(Me.btnCalibrate)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmRangeFinder"
        Me.ShowInTaskbar = False
        Me.Text = "Range Finders"
        CType(Me.updnFinderNumber, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnMaxRange, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnCalibrate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnKnownDistance, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents updnFinderNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents updnOffsetX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents updnOffsetY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents updnOrientation As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents updnMaxRange As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents updnCalibrate As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents updnKnownDistance As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkEnable As System.Windows.Forms.CheckBox
    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtReading As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRange As System.Windows.Forms.TextBox
    Friend WithEvents btnRead As System.Windows.Forms.Button
    Friend WithEvents btnCalibrate As System.Windows.Forms.Button
    Friend WithEvents OK_Button As System.Windows.Forms.Button
End Class
End Namespace
