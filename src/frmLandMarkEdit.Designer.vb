Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLandMarkEdit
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
        Me.UpDnLM = New System.Windows.Forms.NumericUpDown()
        Me.TextBoxName = New System.Windows.Forms.TextBox()
        Me.UpDnLocX = New System.Windows.Forms.NumericUpDown()
        Me.UpDnLocY = New System.Windows.Forms.NumericUpDown()
        Me.UpDnHeight = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidX = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidY = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidWidth = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidHeight = New System.Windows.Forms.NumericUpDown()
        Me.TextBoxRecognized = New System.Windows.Forms.TextBox()
        Me.TextBoxValid = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.timerLmUpdate = New System.Windows.Forms.Timer(Me.components)
        CType(Me.UpDnLM, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnLocX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnLocY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'UpDnLM
        '
        Me.UpDnLM.Location = New System.Drawing.Point(110, 12)
        Me.UpDnLM.Maximum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.UpDnLM.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UpDnLM.Name = "UpDnLM"
        Me.UpDnLM.Size = New System.Drawing.Size(49, 20)
        Me.UpDnLM.TabIndex = 0
        Me.UpDnLM.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'TextBoxName
        '
        Me.TextBoxName.Location = New System.Drawing.Point(170, 12)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.Size = New System.Drawing.Size(130, 20)
        Me.TextBoxName.TabIndex = 1
        '
        'UpDnLocX
        '
        Me.UpDnLocX.BackColor = System.Drawing.Color.LightYellow
        Me.UpDnLocX.Location = New System.Drawing.Point(110, 46)
        Me.UpDnLocX.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnLocX.Name = "UpDnLocX"
        Me.UpDnLocX.Size = New System.Drawing.Size(49, 20)
        Me.UpDnLocX.TabIndex = 2
        '
        'UpDnLocY
        '
        Me.UpDnLocY.BackColor = System.Drawing.Color.LightYellow
        Me.UpDnLocY.Location = New System.Drawing.Point(190, 46)
        Me.UpDnLocY.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnLocY.Name = "UpDnLocY"
        Me.UpDnLocY.Size = New System.Drawing.Size(49, 20)
        Me.UpDnLocY.TabIndex = 3
        '
        'UpDnHeight
        '
        Me.UpDnHeight.Location = New System.Drawing.Point(110, 74)
        Me.UpDnHeight.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnHeight.Name = "UpDnHeight"
        Me.UpDnHeight.Size = New System.Drawing.Size(49, 20)
        Me.UpDnHeight.TabIndex = 4
        '
        'UpDnValidX
        '
        Me.UpDnValidX.BackColor = System.Drawing.Color.AliceBlue
        Me.UpDnValidX.Location = New System.Drawing.Point(110, 108)
        Me.UpDnValidX.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnValidX.Name = "UpDnValidX"
        Me.UpDnValidX.Size = New System.Drawing.Size(49, 20)
        Me.UpDnValidX.TabIndex = 5
        '
        'UpDnValidY
        '
        Me.UpDnValidY.BackColor = System.Drawing.Color.AliceBlue
        Me.UpDnValidY.Location = New System.Drawing.Point(190, 108)
        Me.UpDnValidY.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnValidY.Name = "UpDnValidY"
        Me.UpDnValidY.Size = New System.Drawing.Size(49, 20)
        Me.UpDnValidY.TabIndex = 6
        '
        'UpDnValidWidth
        '
        Me.UpDnValidWidth.BackColor = System.Drawing.Color.AliceBlue
        Me.UpDnValidWidth.Location = New System.Drawing.Point(110, 136)
        Me.UpDnValidWidth.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnValidWidth.Name = "UpDnValidWidth"
        Me.UpDnValidWidth.Size = New System.Drawing.Size(49, 20)
        Me.UpDnValidWidth.TabIndex = 7
        '
        'UpDnValidHeight
        '
        Me.UpDnValidHeight.BackColor = System.Drawing.Color.AliceBlue
        Me.UpDnValidHeight.Location = New System.Drawing.Point(190, 136)
        Me.UpDnValidHeight.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UpDnValidHeight.Name = "UpDnValidHeight"
        Me.UpDnValidHeight.Size = New System.Drawing.Size(49, 20)
        Me.UpDnValidHeight.TabIndex = 8
        '
        'TextBoxRecognized
        '
        Me.TextBoxRecognized.Location = New System.Drawing.Point(110, 170)
        Me.TextBoxRecognized.Name = "TextBoxRecognized"
        Me.TextBoxRecognized.ReadOnly = True
        Me.TextBoxRecognized.Size = New System.Drawing.Size(49, 20)
        Me.TextBoxRecognized.TabIndex = 9
        Me.TextBoxRecognized.TabStop = False
        '
        'TextBoxValid
        '
        Me.TextBoxValid.Location = New System.Drawing.Point(190, 170)
        Me.TextBoxValid.Name = "TextBoxValid"
        Me.TextBoxValid.ReadOnly = True
        Me.TextBoxValid.Size = New System.Drawing.Size(49, 20)
        Me.TextBoxValid.TabIndex = 10
        Me.TextBoxValid.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Landmark"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 13)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "Location           X"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(167, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(17, 13)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = " Y"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 76)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "Height"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 110)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 13)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "Valid Region     X"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(167, 110)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(17, 13)
        Me.Label6.TabIndex = 25
        Me.Label6.Text = " Y"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 138)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(90, 13)
        Me.Label7.TabIndex = 26
        Me.Label7.Text = "      Width, Height"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 172)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(62, 13)
        Me.Label8.TabIndex = 27
        Me.Label8.Text = "Recognized"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(245, 172)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(30, 13)
        Me.Label9.TabIndex = 28
        Me.Label9.Text = "Valid"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(12, 204)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(230, 9)
        Me.Label10.TabIndex = 29
        Me.Label10.Text = "  (Click a location or region box, then click or drag on the map)"
        '
        'OK_Button
        '
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLight
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.OK_Button.Location = New System.Drawing.Point(233, 222)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 11
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'timerLmUpdate
        '
        Me.timerLmUpdate.Enabled = True
        Me.timerLmUpdate.Interval = 250
        '
        'frmLandMarkEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(312, 257)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxValid)
        Me.Controls.Add(Me.TextBoxRecognized)
        Me.Controls.Add(Me.UpDnValidHeight)
        Me.Controls.Add(Me.UpDnValidWidth)
        Me.Controls.Add(Me.UpDnValidY)
        Me.Controls.Add(Me.UpDnValidX)
        Me.Controls.Add(Me.UpDnHeight)
        Me.Controls.Add(Me.UpDnLocY)
        Me.Controls.Add(Me.UpDnLocX)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.UpDnLM)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmLandMarkEdit"
        Me.ShowInTaskbar = False
        Me.Text = "Landmark Edit"
        CType(Me.UpDnLM, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnLocX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnLocY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UpDnLM As System.Windows.Forms.NumericUpDown
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents UpDnLocX As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnLocY As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidX As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidY As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents TextBoxRecognized As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxValid As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents timerLmUpdate As System.Windows.Forms.Timer
End Class
End Namespace
