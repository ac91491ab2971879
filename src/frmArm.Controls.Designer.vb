Namespace TorreRio
Partial Class frmArm
    Inherits System.Windows.Forms.Form

    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents tsslAngles As ToolStripStatusLabel
    Friend WithEvents tsslArmStatus As ToolStripStatusLabel
    Friend WithEvents butReset As Button
    Friend WithEvents timerArmUpdate As Timer
    Friend WithEvents tsslPosition As ToolStripStatusLabel
    Friend WithEvents pbxArm As PictureBox
    Friend WithEvents tsslXY As ToolStripStatusLabel
    Friend WithEvents tsslJoint As ToolStripStatusLabel
    Friend WithEvents butHome As Button
    Friend WithEvents butStop As Button
    Friend WithEvents rtbDynaParam As RichTextBox
    Friend WithEvents timerArmWatchDog As Timer
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents picObject As PictureBox
    Friend WithEvents butPickUp As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents updnX As NumericUpDown
    Friend WithEvents textboxName As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents updnY As NumericUpDown
    Friend WithEvents updnOrientation As NumericUpDown
    Friend WithEvents updnHeight As NumericUpDown
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents butMoreDetails As Button
    Friend WithEvents updnServo As NumericUpDown
    Friend WithEvents updnComPort As NumericUpDown
    Friend WithEvents lblComPort As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents updnRotation As NumericUpDown
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label8 As Label
    Friend WithEvents upDnGripOffset As NumericUpDown
    Friend WithEvents Label9 As Label
    Friend WithEvents updnGripOffsetY As NumericUpDown
    Friend WithEvents Label10 As Label
    Friend WithEvents updnGripOffsetX As NumericUpDown
    Public WithEvents UpDnObject As NumericUpDown
    Friend WithEvents gbxCameraOffsets As GroupBox
    Friend WithEvents upDnCameraTilt As NumericUpDown
    Friend WithEvents Label13 As Label
    Friend WithEvents UpDnCameraZ As NumericUpDown
    Friend WithEvents Label12 As Label
    Friend WithEvents upDnCameraY As NumericUpDown
    Friend WithEvents Label11 As Label
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents updnShoulderBaseZ As NumericUpDown
    Friend WithEvents Label15 As Label
End Class
End Namespace
