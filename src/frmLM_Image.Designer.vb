Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLM_Image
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
        Me.picLM_Large = New System.Windows.Forms.PictureBox()
        CType(Me.picLM_Large, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picLM_Large
        '
        Me.picLM_Large.BackColor = System.Drawing.Color.White
        Me.picLM_Large.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picLM_Large.Location = New System.Drawing.Point(0, 0)
        Me.picLM_Large.Name = "picLM_Large"
        Me.picLM_Large.Size = New System.Drawing.Size(320, 240)
        Me.picLM_Large.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLM_Large.TabIndex = 0
        Me.picLM_Large.TabStop = False
        '
        'frmLM_Image
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(320, 240)
        Me.Controls.Add(Me.picLM_Large)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmLM_Image"
        Me.ShowInTaskbar = False
        Me.Text = "Landmark Image"
        CType(Me.picLM_Large, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picLM_Large As System.Windows.Forms.PictureBox
End Class
End Namespace
