Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSlam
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
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMapRaw = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMapThreshold = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMapSmooth = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMapEdge = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.updnMapSelect = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.radioNoWait = New System.Windows.Forms.RadioButton()
        Me.radioWaitForScan = New System.Windows.Forms.RadioButton()
        Me.updnTime = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnExplore = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.updnMapSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.updnTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMap})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(254, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuMap
        '
        Me.mnuMap.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMapRaw, Me.mnuMapThreshold, Me.mnuMapSmooth, Me.mnuMapEdge})
        Me.mnuMap.Name = "mnuMap"
        Me.mnuMap.Size = New System.Drawing.Size(43, 20)
        Me.mnuMap.Text = "Map"
        '
        'mnuMapRaw
        '
        Me.mnuMapRaw.Checked = True
        Me.mnuMapRaw.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuMapRaw.Name = "mnuMapRaw"
        Me.mnuMapRaw.Size = New System.Drawing.Size(152, 22)
        Me.mnuMapRaw.Text = "Raw"
        '
        'mnuMapThreshold
        '
        Me.mnuMapThreshold.Name = "mnuMapThreshold"
        Me.mnuMapThreshold.Size = New System.Drawing.Size(152, 22)
        Me.mnuMapThreshold.Text = "Thresholded"
        '
        'mnuMapSmooth
        '
        Me.mnuMapSmooth.Name = "mnuMapSmooth"
        Me.mnuMapSmooth.Size = New System.Drawing.Size(152, 22)
        Me.mnuMapSmooth.Text = "Smooth"
        '
        'mnuMapEdge
        '
        Me.mnuMapEdge.Name = "mnuMapEdge"
        Me.mnuMapEdge.Size = New System.Drawing.Size(152, 22)
        Me.mnuMapEdge.Text = "Edge"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(95, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Show particle map"
        '
        'updnMapSelect
        '
        Me.updnMapSelect.Location = New System.Drawing.Point(130, 36)
        Me.updnMapSelect.Maximum = New Decimal(New Integer() {31, 0, 0, 0})
        Me.updnMapSelect.Name = "updnMapSelect"
        Me.updnMapSelect.Size = New System.Drawing.Size(49, 20)
        Me.updnMapSelect.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.updnTime)
        Me.GroupBox1.Controls.Add(Me.radioWaitForScan)
        Me.GroupBox1.Controls.Add(Me.radioNoWait)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 66)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(230, 70)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "After each move"
        '
        'radioNoWait
        '
        Me.radioNoWait.AutoSize = True
        Me.radioNoWait.Checked = True
        Me.radioNoWait.Location = New System.Drawing.Point(10, 20)
        Me.radioNoWait.Name = "radioNoWait"
        Me.radioNoWait.Size = New System.Drawing.Size(88, 17)
        Me.radioNoWait.TabIndex = 0
        Me.radioNoWait.TabStop = True
        Me.radioNoWait.Text = "Go on at once"
        '
        'radioWaitForScan
        '
        Me.radioWaitForScan.AutoSize = True
        Me.radioWaitForScan.Location = New System.Drawing.Point(10, 44)
        Me.radioWaitForScan.Name = "radioWaitForScan"
        Me.radioWaitForScan.Size = New System.Drawing.Size(110, 17)
        Me.radioWaitForScan.TabIndex = 1
        Me.radioWaitForScan.Text = "Wait for range data"
        '
        'updnTime
        '
        Me.updnTime.Location = New System.Drawing.Point(130, 43)
        Me.updnTime.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.updnTime.Name = "updnTime"
        Me.updnTime.Size = New System.Drawing.Size(40, 20)
        Me.updnTime.TabIndex = 2
        Me.updnTime.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(174, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "seconds"
        '
        'btnExplore
        '
        Me.btnExplore.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnExplore.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnExplore.Location = New System.Drawing.Point(12, 148)
        Me.btnExplore.Name = "btnExplore"
        Me.btnExplore.Size = New System.Drawing.Size(110, 23)
        Me.btnExplore.TabIndex = 3
        Me.btnExplore.Text = "Explore"
        Me.btnExplore.UseVisualStyleBackColor = False
        '
        'btnStop
        '
        Me.btnStop.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnStop.Location = New System.Drawing.Point(132, 148)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(110, 23)
        Me.btnStop.TabIndex = 4
        Me.btnStop.Text = "Stop SLAM"
        Me.btnStop.UseVisualStyleBackColor = False
        '
        'frmSlam
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(254, 183)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnExplore)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.updnMapSelect)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmSlam"
        Me.ShowInTaskbar = False
        Me.Text = "SLAM"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.updnMapSelect, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.updnTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapRaw As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapThreshold As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapSmooth As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapEdge As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents updnMapSelect As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radioNoWait As System.Windows.Forms.RadioButton
    Friend WithEvents radioWaitForScan As System.Windows.Forms.RadioButton
    Friend WithEvents updnTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnExplore As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
End Class
End Namespace
