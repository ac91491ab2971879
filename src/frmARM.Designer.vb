Namespace TorreRio
Partial Class frmArm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmArm))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslArmStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslJoint = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslAngles = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslPosition = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslXY = New System.Windows.Forms.ToolStripStatusLabel()
        Me.butReset = New System.Windows.Forms.Button()
        Me.timerArmUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.pbxArm = New System.Windows.Forms.PictureBox()
        Me.butHome = New System.Windows.Forms.Button()
        Me.butStop = New System.Windows.Forms.Button()
        Me.rtbDynaParam = New System.Windows.Forms.RichTextBox()
        Me.timerArmWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.updnY = New System.Windows.Forms.NumericUpDown()
        Me.updnOrientation = New System.Windows.Forms.NumericUpDown()
        Me.updnHeight = New System.Windows.Forms.NumericUpDown()
        Me.updnX = New System.Windows.Forms.NumericUpDown()
        Me.updnServo = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.updnComPort = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.picObject = New System.Windows.Forms.PictureBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.updnRotation = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.upDnGripOffset = New System.Windows.Forms.NumericUpDown()
        Me.updnGripOffsetY = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.updnGripOffsetX = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.upDnCameraY = New System.Windows.Forms.NumericUpDown()
        Me.UpDnCameraZ = New System.Windows.Forms.NumericUpDown()
        Me.upDnCameraTilt = New System.Windows.Forms.NumericUpDown()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.updnShoulderBaseZ = New System.Windows.Forms.NumericUpDown()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.updnShoulderBaseY = New System.Windows.Forms.NumericUpDown()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.updnShoulderSpringFactor = New System.Windows.Forms.NumericUpDown()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.updnElbowSpringFactor = New System.Windows.Forms.NumericUpDown()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.UpDnObject = New System.Windows.Forms.NumericUpDown()
        Me.butPickUp = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.textboxName = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.butMoreDetails = New System.Windows.Forms.Button()
        Me.lblComPort = New System.Windows.Forms.Label()
        Me.gbxCameraOffsets = New System.Windows.Forms.GroupBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.pbxArm, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnServo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnComPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picObject, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnRotation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnGripOffset, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnGripOffsetY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnGripOffsetX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnCameraY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnCameraZ, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnCameraTilt, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderBaseZ, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderBaseY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderSpringFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnElbowSpringFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnObject, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.gbxCameraOffsets.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslArmStatus, Me.tsslJoint, Me.tsslAngles, Me.tsslPosition, Me.tsslXY})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 711)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(569, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslArmStatus
        '
        Me.tsslArmStatus.AutoSize = False
        Me.tsslArmStatus.AutoToolTip = True
        Me.tsslArmStatus.Name = "tsslArmStatus"
        Me.tsslArmStatus.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslArmStatus.Text = "--"
        Me.tsslArmStatus.ToolTipText = "Arm Status"
        '
        'tsslJoint
        '
        Me.tsslJoint.AutoSize = False
        Me.tsslJoint.Name = "tsslJoint"
        Me.tsslJoint.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslJoint.Text = "  --  "
        Me.tsslJoint.ToolTipText = "Joint Selected"
        '
        'tsslAngles
        '
        Me.tsslAngles.AutoSize = False
        Me.tsslAngles.AutoToolTip = True
        Me.tsslAngles.Name = "tsslAngles"
        Me.tsslAngles.Size = New System.Drawing.Size(107, constAlarm)
        Me.tsslAngles.Text = "--"
        Me.tsslAngles.ToolTipText = "Joint Angle"
        '
        'tsslPosition
        '
        Me.tsslPosition.AutoSize = False
        Me.tsslPosition.Name = "tsslPosition"
        Me.tsslPosition.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslPosition.Text = "  --  "
        Me.tsslPosition.ToolTipText = "Segment End Pont"
        '
        'tsslXY
        '
        Me.tsslXY.AutoSize = False
        Me.tsslXY.Name = "tsslXY"
        Me.tsslXY.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslXY.Text = "  --  "
        '
        'butReset
        '
        Me.butReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butReset.Location = New System.Drawing.Point(247, 688)
        Me.butReset.Name = "butReset"
        Me.butReset.Size = New System.Drawing.Size(97, 23)
        Me.butReset.TabIndex = 9
        Me.butReset.Text = "Reset"
        Me.butReset.UseVisualStyleBackColor = True
        '
        'timerArmUpdate
        '
        Me.timerArmUpdate.Interval = 500
        '
        'pbxArm
        '
        Me.pbxArm.Location = New System.Drawing.Point(12, 2)
        Me.pbxArm.Name = "pbxArm"
        Me.pbxArm.Size = New System.Drawing.Size(519, 397)
        Me.pbxArm.TabIndex = 10
        Me.pbxArm.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbxArm, "Manual Control:  Right click to select joint.  Mouse wheel to adjust.  OR, click " & _
        "on desired gripper position.")
        '
        'butHome
        '
        Me.butHome.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butHome.Location = New System.Drawing.Point(350, 688)
        Me.butHome.Name = "butHome"
        Me.butHome.Size = New System.Drawing.Size(97, 23)
        Me.butHome.TabIndex = constHiTemperature
        Me.butHome.Text = "Home"
        Me.butHome.UseVisualStyleBackColor = True
        '
        'butStop
        '
        Me.butStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butStop.Location = New System.Drawing.Point(453, 688)
        Me.butStop.Name = "butStop"
        Me.butStop.Size = New System.Drawing.Size(97, 23)
        Me.butStop.TabIndex = 12
        Me.butStop.Text = "STOP"
        Me.butStop.UseVisualStyleBackColor = True
        '
        'rtbDynaParam
        '
        Me.rtbDynaParam.AcceptsTab = True
        Me.rtbDynaParam.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.rtbDynaParam.BackColor = System.Drawing.SystemColors.ControlLight
        Me.rtbDynaParam.Font = New System.Drawing.Font("Courier New", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbDynaParam.Location = New System.Drawing.Point(297, 405)
        Me.rtbDynaParam.Name = "rtbDynaParam"
        Me.rtbDynaParam.Size = New System.Drawing.Size(234, 133)
        Me.rtbDynaParam.TabIndex = 4
        Me.rtbDynaParam.Text = ""
        Me.rtbDynaParam.WordWrap = False
        '
        'timerArmWatchDog
        '
        Me.timerArmWatchDog.Interval = 1000
        '
        'updnY
        '
        Me.updnY.Location = New System.Drawing.Point(79, 58)
        Me.updnY.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.updnY.Name = "updnY"
        Me.updnY.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnY.TabIndex = 57
        Me.ToolTip1.SetToolTip(Me.updnY, "Object Location")
        '
        'updnOrientation
        '
        Me.updnOrientation.Location = New System.Drawing.Point(77, 97)
        Me.updnOrientation.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.updnOrientation.Minimum = New Decimal(New Integer() {180, 0, 0, -2147483648})
        Me.updnOrientation.Name = "updnOrientation"
        Me.updnOrientation.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnOrientation.TabIndex = 56
        Me.ToolTip1.SetToolTip(Me.updnOrientation, "Desired Bot orientation for pickup")
        '
        'updnHeight
        '
        Me.updnHeight.Location = New System.Drawing.Point(6, 97)
        Me.updnHeight.Maximum = New Decimal(New Integer() {50000, 0, 0, 0})
        Me.updnHeight.Minimum = New Decimal(New Integer() {50000, 0, 0, -2147483648})
        Me.updnHeight.Name = "updnHeight"
        Me.updnHeight.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnHeight.TabIndex = 55
        Me.ToolTip1.SetToolTip(Me.updnHeight, "Object height above ground")
        '
        'updnX
        '
        Me.updnX.Location = New System.Drawing.Point(6, 58)
        Me.updnX.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.updnX.Name = "updnX"
        Me.updnX.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnX.TabIndex = 54
        Me.ToolTip1.SetToolTip(Me.updnX, "Object location")
        '
        'updnServo
        '
        Me.updnServo.Location = New System.Drawing.Point(376, 518)
        Me.updnServo.Maximum = New Decimal(New Integer() {7, 0, 0, 0})
        Me.updnServo.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.updnServo.Name = "updnServo"
        Me.updnServo.Size = New System.Drawing.Size(38, 20)
        Me.updnServo.TabIndex = 55
        Me.ToolTip1.SetToolTip(Me.updnServo, "Desired Bot location for pickup")
        Me.updnServo.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(92, 81)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(constTorqueMax, 13)
        Me.Label4.TabIndex = MAXNUM_RXPARAM
        Me.Label4.Text = "Y"
        Me.ToolTip1.SetToolTip(Me.Label4, "Object location")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 81)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(constTorqueMax, 13)
        Me.Label2.TabIndex = 58
        Me.Label2.Text = "X"
        Me.ToolTip1.SetToolTip(Me.Label2, "Object location")
        '
        'updnComPort
        '
        Me.updnComPort.Location = New System.Drawing.Point(19, 648)
        Me.updnComPort.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.updnComPort.Name = "updnComPort"
        Me.updnComPort.Size = New System.Drawing.Size(38, 20)
        Me.updnComPort.TabIndex = 56
        Me.ToolTip1.SetToolTip(Me.updnComPort, "Serial Port for usb2Dynamixel")
        Me.updnComPort.Value = New Decimal(New Integer() {999, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(constElbowToWristR, 76)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 61
        Me.Label5.Text = "Orientation"
        Me.ToolTip1.SetToolTip(Me.Label5, "Bot Orientation for pickup")
        '
        'picObject
        '
        Me.picObject.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picObject.Location = New System.Drawing.Point(149, 59)
        Me.picObject.Name = "picObject"
        Me.picObject.Size = New System.Drawing.Size(122, 117)
        Me.picObject.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picObject.TabIndex = 47
        Me.picObject.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picObject, "Place ER1 directory in 'Program Files (X86)")
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(constElbowToWristR, 168)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(47, 13)
        Me.Label6.TabIndex = 63
        Me.Label6.Text = "Rotation"
        Me.ToolTip1.SetToolTip(Me.Label6, "Bot Orientation for pickup")
        '
        'updnRotation
        '
        Me.updnRotation.Location = New System.Drawing.Point(71, 145)
        Me.updnRotation.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.updnRotation.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.updnRotation.Name = "updnRotation"
        Me.updnRotation.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnRotation.TabIndex = 62
        Me.ToolTip1.SetToolTip(Me.updnRotation, "Desired Bot orientation for pickup")
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(-3, 119)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(constElbowToWristR, 13)
        Me.Label8.TabIndex = 65
        Me.Label8.Text = "Grip Z Offset"
        Me.ToolTip1.SetToolTip(Me.Label8, "Distance (in mm) to position gripper from the Visual location")
        '
        'upDnGripOffset
        '
        Me.upDnGripOffset.Location = New System.Drawing.Point(0, 94)
        Me.upDnGripOffset.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.upDnGripOffset.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.upDnGripOffset.Name = "upDnGripOffset"
        Me.upDnGripOffset.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnGripOffset.TabIndex = ERRBIT_INSTRUCTION
        Me.ToolTip1.SetToolTip(Me.upDnGripOffset, "Distance (in mm) to position gripper from the Visual location")
        '
        'updnGripOffsetY
        '
        Me.updnGripOffsetY.Location = New System.Drawing.Point(70, 94)
        Me.updnGripOffsetY.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.updnGripOffsetY.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.updnGripOffsetY.Name = "updnGripOffsetY"
        Me.updnGripOffsetY.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnGripOffsetY.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.updnGripOffsetY, "Distance (in mm) to position gripper from the Visual location")
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(70, 119)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(constElbowToWristR, 13)
        Me.Label9.TabIndex = constElbowToWristR
        Me.Label9.Text = "Grip Y Offset"
        Me.ToolTip1.SetToolTip(Me.Label9, "Distance (in mm) to position gripper from the Visual location")
        '
        'updnGripOffsetX
        '
        Me.updnGripOffsetX.Location = New System.Drawing.Point(3, 145)
        Me.updnGripOffsetX.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.updnGripOffsetX.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.updnGripOffsetX.Name = "updnGripOffsetX"
        Me.updnGripOffsetX.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnGripOffsetX.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.updnGripOffsetX, "Distance (in mm) to position gripper from the Visual location")
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(0, 168)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(constElbowToWristR, 13)
        Me.Label10.TabIndex = 69
        Me.Label10.Text = "Grip X Offset"
        Me.ToolTip1.SetToolTip(Me.Label10, "Distance (in mm) to position gripper from the Visual location")
        '
        'upDnCameraY
        '
        Me.upDnCameraY.Location = New System.Drawing.Point(6, 16)
        Me.upDnCameraY.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.upDnCameraY.Minimum = New Decimal(New Integer() {500, 0, 0, -2147483648})
        Me.upDnCameraY.Name = "upDnCameraY"
        Me.upDnCameraY.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnCameraY.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.upDnCameraY, "Distance (in mm)")
        '
        'UpDnCameraZ
        '
        Me.UpDnCameraZ.Location = New System.Drawing.Point(69, 16)
        Me.UpDnCameraZ.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.UpDnCameraZ.Minimum = New Decimal(New Integer() {500, 0, 0, -2147483648})
        Me.UpDnCameraZ.Name = "UpDnCameraZ"
        Me.UpDnCameraZ.Size = New System.Drawing.Size(constPunch, 20)
        Me.UpDnCameraZ.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.UpDnCameraZ, "Distance (in mm)")
        '
        'upDnCameraTilt
        '
        Me.upDnCameraTilt.Location = New System.Drawing.Point(132, 16)
        Me.upDnCameraTilt.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.upDnCameraTilt.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.upDnCameraTilt.Name = "upDnCameraTilt"
        Me.upDnCameraTilt.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnCameraTilt.TabIndex = 70
        Me.ToolTip1.SetToolTip(Me.upDnCameraTilt, "Tilt from elbow orientation")
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(129, 39)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(70, 13)
        Me.Label13.TabIndex = 69
        Me.Label13.Text = "Tilt (Degrees)"
        Me.ToolTip1.SetToolTip(Me.Label13, "Tilt in degrees from horizontal")
        '
        'updnShoulderBaseZ
        '
        Me.updnShoulderBaseZ.Location = New System.Drawing.Point(69, 16)
        Me.updnShoulderBaseZ.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.updnShoulderBaseZ.Name = "updnShoulderBaseZ"
        Me.updnShoulderBaseZ.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnShoulderBaseZ.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.updnShoulderBaseZ, "Distance (in mm) from ground")
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(66, 39)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(39, 13)
        Me.Label15.TabIndex = constElbowToWristR
        Me.Label15.Text = "Z (mm)"
        Me.ToolTip1.SetToolTip(Me.Label15, "Distance (in mm) from ground")
        '
        'updnShoulderBaseY
        '
        Me.updnShoulderBaseY.Location = New System.Drawing.Point(6, 16)
        Me.updnShoulderBaseY.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnShoulderBaseY.Minimum = New Decimal(New Integer() {1000, 0, 0, -2147483648})
        Me.updnShoulderBaseY.Name = "updnShoulderBaseY"
        Me.updnShoulderBaseY.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnShoulderBaseY.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.updnShoulderBaseY, "Distance (in mm) from Bot center")
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(6, 39)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(39, 13)
        Me.Label16.TabIndex = 65
        Me.Label16.Text = "Y (mm)"
        Me.ToolTip1.SetToolTip(Me.Label16, "Distance (in mm) from Bot center")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 122)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(63, 13)
        Me.Label3.TabIndex = 59
        Me.Label3.Text = "Height (mm)"
        Me.ToolTip1.SetToolTip(Me.Label3, "Height above ground")
        '
        'updnShoulderSpringFactor
        '
        Me.updnShoulderSpringFactor.Location = New System.Drawing.Point(83, 648)
        Me.updnShoulderSpringFactor.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.updnShoulderSpringFactor.Name = "updnShoulderSpringFactor"
        Me.updnShoulderSpringFactor.Size = New System.Drawing.Size(38, 20)
        Me.updnShoulderSpringFactor.TabIndex = 73
        Me.ToolTip1.SetToolTip(Me.updnShoulderSpringFactor, "Used if a spring is added to Shoulder joint to aid lift.  Set to 0 if no spring i" & _
        "s installed.")
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(85, 688)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(75, 13)
        Me.Label14.TabIndex = 74
        Me.Label14.Text = "Spring Factors"
        Me.ToolTip1.SetToolTip(Me.Label14, "Used if springs are added to aid lift.  Set to 0 if no spring is installed.")
        '
        'updnElbowSpringFactor
        '
        Me.updnElbowSpringFactor.Location = New System.Drawing.Point(127, 648)
        Me.updnElbowSpringFactor.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.updnElbowSpringFactor.Name = "updnElbowSpringFactor"
        Me.updnElbowSpringFactor.Size = New System.Drawing.Size(38, 20)
        Me.updnElbowSpringFactor.TabIndex = 75
        Me.ToolTip1.SetToolTip(Me.updnElbowSpringFactor, "Used if a spring is added to Elbow joint to aid lift.  Set to 0 if no spring is i" & _
        "nstalled.")
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(80, 671)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(49, 13)
        Me.Label17.TabIndex = 76
        Me.Label17.Text = "Shoulder"
        Me.ToolTip1.SetToolTip(Me.Label17, "Used for possible Spring to help lift Shoulder.  Set to 0 if no spring is instal" & _
        "led.")
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(129, 671)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(constPresentPosition, 13)
        Me.Label18.TabIndex = 77
        Me.Label18.Text = "Elbow"
        Me.ToolTip1.SetToolTip(Me.Label18, "Used for possible Spring to help lift Shoulder.  Set to 0 if no spring is instal" & _
        "led.")
        '
        'UpDnObject
        '
        Me.UpDnObject.Location = New System.Drawing.Point(6, 19)
        Me.UpDnObject.Maximum = New Decimal(New Integer() {constHiTemperature, 0, 0, 0})
        Me.UpDnObject.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UpDnObject.Name = "UpDnObject"
        Me.UpDnObject.Size = New System.Drawing.Size(51, 20)
        Me.UpDnObject.TabIndex = 35
        Me.UpDnObject.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'butPickUp
        '
        Me.butPickUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butPickUp.Location = New System.Drawing.Point(210, 202)
        Me.butPickUp.Name = "butPickUp"
        Me.butPickUp.Size = New System.Drawing.Size(61, 23)
        Me.butPickUp.TabIndex = constPunch
        Me.butPickUp.Text = "Pick Up"
        Me.butPickUp.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(62, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Object"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.GroupBox1.Controls.Add(Me.picObject)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.updnY)
        Me.GroupBox1.Controls.Add(Me.updnOrientation)
        Me.GroupBox1.Controls.Add(Me.updnHeight)
        Me.GroupBox1.Controls.Add(Me.updnX)
        Me.GroupBox1.Controls.Add(Me.butPickUp)
        Me.GroupBox1.Controls.Add(Me.textboxName)
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.UpDnObject)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 405)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(279, 237)
        Me.GroupBox1.TabIndex = 51
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Auto Control"
        '
        'textboxName
        '
        Me.textboxName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.textboxName.CausesValidation = False
        Me.textboxName.Location = New System.Drawing.Point(125, constAlarmShutDown)
        Me.textboxName.Name = "textboxName"
        Me.textboxName.Size = New System.Drawing.Size(107, 20)
        Me.textboxName.TabIndex = 53
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.updnGripOffsetX)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.updnGripOffsetY)
        Me.GroupBox2.Controls.Add(Me.updnRotation)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.upDnGripOffset)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 44)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(137, 184)
        Me.GroupBox2.TabIndex = 63
        Me.GroupBox2.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(238, 21)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(35, 13)
        Me.Label7.TabIndex = 52
        Me.Label7.Text = "Name"
        '
        'butMoreDetails
        '
        Me.butMoreDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butMoreDetails.Location = New System.Drawing.Point(420, 515)
        Me.butMoreDetails.Name = "butMoreDetails"
        Me.butMoreDetails.Size = New System.Drawing.Size(97, 23)
        Me.butMoreDetails.TabIndex = 52
        Me.butMoreDetails.Text = "More Details"
        Me.butMoreDetails.UseVisualStyleBackColor = True
        '
        'lblComPort
        '
        Me.lblComPort.AutoSize = True
        Me.lblComPort.Location = New System.Drawing.Point(16, 671)
        Me.lblComPort.Name = "lblComPort"
        Me.lblComPort.Size = New System.Drawing.Size(50, 13)
        Me.lblComPort.TabIndex = 62
        Me.lblComPort.Text = "Com Port"
        '
        'gbxCameraOffsets
        '
        Me.gbxCameraOffsets.BackColor = System.Drawing.SystemColors.ControlDark
        Me.gbxCameraOffsets.Controls.Add(Me.upDnCameraTilt)
        Me.gbxCameraOffsets.Controls.Add(Me.Label13)
        Me.gbxCameraOffsets.Controls.Add(Me.UpDnCameraZ)
        Me.gbxCameraOffsets.Controls.Add(Me.Label12)
        Me.gbxCameraOffsets.Controls.Add(Me.upDnCameraY)
        Me.gbxCameraOffsets.Controls.Add(Me.Label11)
        Me.gbxCameraOffsets.Location = New System.Drawing.Point(297, 548)
        Me.gbxCameraOffsets.Name = "gbxCameraOffsets"
        Me.gbxCameraOffsets.Size = New System.Drawing.Size(234, 63)
        Me.gbxCameraOffsets.TabIndex = 63
        Me.gbxCameraOffsets.TabStop = False
        Me.gbxCameraOffsets.Text = "Camera Offsets From Elbow-Wrist Junction"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(66, 39)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(39, 13)
        Me.Label12.TabIndex = constElbowToWristR
        Me.Label12.Text = "Z (mm)"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 39)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 13)
        Me.Label11.TabIndex = 65
        Me.Label11.Text = "Y (mm)"
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.GroupBox3.Controls.Add(Me.updnShoulderBaseZ)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.updnShoulderBaseY)
        Me.GroupBox3.Controls.Add(Me.Label16)
        Me.GroupBox3.Location = New System.Drawing.Point(297, 617)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(234, 63)
        Me.GroupBox3.TabIndex = 71
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Shoulder Base Offsets"
        '
        'frmArm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(569, 733)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.updnElbowSpringFactor)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.updnShoulderSpringFactor)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.gbxCameraOffsets)
        Me.Controls.Add(Me.updnServo)
        Me.Controls.Add(Me.butMoreDetails)
        Me.Controls.Add(Me.rtbDynaParam)
        Me.Controls.Add(Me.lblComPort)
        Me.Controls.Add(Me.butStop)
        Me.Controls.Add(Me.updnComPort)
        Me.Controls.Add(Me.butHome)
        Me.Controls.Add(Me.butReset)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.pbxArm)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmArm"
        Me.Text = "GotAnArm"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.pbxArm, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnServo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnComPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picObject, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnRotation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnGripOffset, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnGripOffsetY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnGripOffsetX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnCameraY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnCameraZ, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnCameraTilt, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderBaseZ, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderBaseY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderSpringFactor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnElbowSpringFactor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnObject, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.gbxCameraOffsets.ResumeLayout(False)
        Me.gbxCameraOffsets.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
