Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFaceTraining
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFaceTraining))
        Me.btnAddAll = New System.Windows.Forms.Button()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.btnSingle = New System.Windows.Forms.Button()
        Me.btnDeleteData = New System.Windows.Forms.Button()
        Me.label2 = New System.Windows.Forms.Label()
        Me.btnRecord10Faces = New System.Windows.Forms.Button()
        Me.NAME_PERSON = New System.Windows.Forms.TextBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.btnNextImage = New System.Windows.Forms.Button()
        Me.btnPrevImage = New System.Windows.Forms.Button()
        Me.btnAddImage = New System.Windows.Forms.Button()
        Me.picbxFaceTraining = New System.Windows.Forms.PictureBox()
        CType(Me.picbxFaceTraining, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnAddAll
        '
        Me.btnAddAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddAll.Location = New System.Drawing.Point(58, 185)
        Me.btnAddAll.Name = "btnAddAll"
        Me.btnAddAll.Size = New System.Drawing.Size(139, 23)
        Me.btnAddAll.TabIndex = 41
        Me.btnAddAll.Text = "ADD ALL..."
        Me.btnAddAll.UseVisualStyleBackColor = True
        Me.btnAddAll.Visible = False
        '
        'lblCount
        '
        Me.lblCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCount.AutoSize = True
        Me.lblCount.Location = New System.Drawing.Point(131, 295)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(47, 13)
        Me.lblCount.TabIndex = 40
        Me.lblCount.Text = "Count: 0"
        '
        'btnSingle
        '
        Me.btnSingle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSingle.Location = New System.Drawing.Point(131, 290)
        Me.btnSingle.Name = "btnSingle"
        Me.btnSingle.Size = New System.Drawing.Size(102, 23)
        Me.btnSingle.TabIndex = 39
        Me.btnSingle.Text = "Restart 1 Face"
        Me.btnSingle.UseVisualStyleBackColor = True
        Me.btnSingle.Visible = False
        '
        'btnDeleteData
        '
        Me.btnDeleteData.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDeleteData.Location = New System.Drawing.Point(23, 319)
        Me.btnDeleteData.Name = "btnDeleteData"
        Me.btnDeleteData.Size = New System.Drawing.Size(102, 23)
        Me.btnDeleteData.TabIndex = 38
        Me.btnDeleteData.Text = "Delete Data"
        Me.btnDeleteData.UseVisualStyleBackColor = True
        '
        'label2
        '
        Me.label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(24, 274)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(43, 13)
        Me.label2.TabIndex = 37
        Me.label2.Text = "Options"
        '
        'btnRecord10Faces
        '
        Me.btnRecord10Faces.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRecord10Faces.Location = New System.Drawing.Point(23, 290)
        Me.btnRecord10Faces.Name = "btnRecord10Faces"
        Me.btnRecord10Faces.Size = New System.Drawing.Size(102, 23)
        Me.btnRecord10Faces.TabIndex = 36
        Me.btnRecord10Faces.Text = "Record 10 Faces"
        Me.btnRecord10Faces.UseVisualStyleBackColor = True
        '
        'NAME_PERSON
        '
        Me.NAME_PERSON.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NAME_PERSON.Location = New System.Drawing.Point(71, 243)
        Me.NAME_PERSON.Name = "NAME_PERSON"
        Me.NAME_PERSON.Size = New System.Drawing.Size(158, 20)
        Me.NAME_PERSON.TabIndex = 35
        Me.NAME_PERSON.Text = "PERSON1"
        '
        'label1
        '
        Me.label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(24, 246)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(41, 13)
        Me.label1.TabIndex = 34
        Me.label1.Text = "NAME:"
        '
        'btnNextImage
        '
        Me.btnNextImage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNextImage.Location = New System.Drawing.Point(203, 214)
        Me.btnNextImage.Name = "btnNextImage"
        Me.btnNextImage.Size = New System.Drawing.Size(29, 23)
        Me.btnNextImage.TabIndex = 33
        Me.btnNextImage.Text = ">>"
        Me.btnNextImage.UseVisualStyleBackColor = True
        Me.btnNextImage.Visible = False
        '
        'btnPrevImage
        '
        Me.btnPrevImage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrevImage.Location = New System.Drawing.Point(23, 214)
        Me.btnPrevImage.Name = "btnPrevImage"
        Me.btnPrevImage.Size = New System.Drawing.Size(29, 23)
        Me.btnPrevImage.TabIndex = 32
        Me.btnPrevImage.Text = "<<"
        Me.btnPrevImage.UseVisualStyleBackColor = True
        Me.btnPrevImage.Visible = False
        '
        'btnAddImage
        '
        Me.btnAddImage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddImage.Location = New System.Drawing.Point(58, 214)
        Me.btnAddImage.Name = "btnAddImage"
        Me.btnAddImage.Size = New System.Drawing.Size(139, 23)
        Me.btnAddImage.TabIndex = 31
        Me.btnAddImage.Text = "ADD Image"
        Me.btnAddImage.UseVisualStyleBackColor = True
        '
        'picbxFaceTraining
        '
        Me.picbxFaceTraining.Location = New System.Drawing.Point(23, 13)
        Me.picbxFaceTraining.Name = "picbxFaceTraining"
        Me.picbxFaceTraining.Size = New System.Drawing.Size(210, 157)
        Me.picbxFaceTraining.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picbxFaceTraining.TabIndex = 42
        Me.picbxFaceTraining.TabStop = False
        '
        'frmFaceTraining
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(278, 394)
        Me.Controls.Add(Me.picbxFaceTraining)
        Me.Controls.Add(Me.btnAddAll)
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.btnSingle)
        Me.Controls.Add(Me.btnDeleteData)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.btnRecord10Faces)
        Me.Controls.Add(Me.NAME_PERSON)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.btnNextImage)
        Me.Controls.Add(Me.btnPrevImage)
        Me.Controls.Add(Me.btnAddImage)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmFaceTraining"
        Me.ShowInTaskbar = False
        Me.Text = "Face Training"
        Me.TopMost = True
        CType(Me.picbxFaceTraining, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents NAME_PERSON As System.Windows.Forms.TextBox
    Private WithEvents label1 As System.Windows.Forms.Label
    Public WithEvents lblCount As System.Windows.Forms.Label
    Public WithEvents btnSingle As System.Windows.Forms.Button
    Public WithEvents btnDeleteData As System.Windows.Forms.Button
    Public WithEvents btnRecord10Faces As System.Windows.Forms.Button
    Public WithEvents btnAddAll As System.Windows.Forms.Button
    Public WithEvents btnNextImage As System.Windows.Forms.Button
    Public WithEvents btnPrevImage As System.Windows.Forms.Button
    Friend WithEvents btnAddImage As System.Windows.Forms.Button
    Friend WithEvents picbxFaceTraining As System.Windows.Forms.PictureBox
End Class
End Namespace
