Imports System.ComponentModel
Imports System.Math
Imports System.Threading
Imports System.IO
Imports Phidgets
Imports Microsoft.Kinect
Imports System.Speech.Synthesis
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Emgu.CV
Imports Emgu.CV.Features2D
Imports Emgu.CV.Util
Imports Emgu.CV.Structure
Imports System.Drawing
Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code"
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(TorreRioClass))
        Me.MenuStrip1 = New MenuStrip()
        Me.FileToolStripMenuItem1 = New ToolStripMenuItem()
        Me.mnuLoadSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLoadSettingsFileSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveSettingsFileSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenMapLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVerboseLogFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuER1Selected = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableBumperSwitches = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableEvolutionIRs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdjustIR_Threshold = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableRangerAveraging = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRoboRealmBotSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBotIP = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotPort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPassword = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBotDiameter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMovementAccuracy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMaxTravel = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBotAcceleration = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVelocity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAngularVelocity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAngularAcceleration = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCameraResolution = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCameraFOV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCameraOffset = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCompass = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDockConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.KinectConfigureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLM = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGridSize = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnits = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMapUnits = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuToolsOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowDebugGraphics = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSimulatedMovement = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRecognitionTime = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMidCourseCorrection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableLocalizationWhileMoving = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocalVideoDelay = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllowRoboRealmToControlBot = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMute = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewsURL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWeatherURL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPCVoice = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVoiceCommandEnable = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLogFileEnable = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuXYMotion = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotPose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRangers = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnableRecognizerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableBotRCC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableLocalRCC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableLocalRR = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableYRotation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableGotAGlyph = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableAVM = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRangeCalibration = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewDebug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocalize = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSLAM = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDock = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.StatusDriving = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OpenFD = New System.Windows.Forms.OpenFileDialog()
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.toolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.OpenToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.SaveToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.HelpToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.updnOrientation = New System.Windows.Forms.NumericUpDown()
        Me.lblupdnOrientation = New System.Windows.Forms.Label()
        Me.MapContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLocalizeContext = New System.Windows.Forms.ToolStripMenuItem()
        Me.API_Thread = New System.ComponentModel.BackgroundWorker()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.picDestination = New System.Windows.Forms.PictureBox()
        Me.picBot = New System.Windows.Forms.PictureBox()
        Me.picPause = New System.Windows.Forms.PictureBox()
        Me.picStop = New System.Windows.Forms.PictureBox()
        Me.myMap = New System.Windows.Forms.PictureBox()
        Me.timerWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip2.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MapContextMenu.SuspendLayout()
        CType(Me.picDestination, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBot, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPause, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picStop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.myMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(162, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(205, Byte), Integer))
        Me.MenuStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Visible
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem1, Me.mnuConfigure, Me.mnuTools, Me.HelpToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.MenuStrip1.ShowItemToolTips = True
        Me.MenuStrip1.Size = New System.Drawing.Size(901, 24)
        Me.MenuStrip1.TabIndex = 31
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem1
        '
        Me.FileToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLoadSettings, Me.mnuLoadSettingsFileSelect, Me.mnuSaveSettings, Me.mnuSaveSettingsFileSelect, Me.ToolStripSeparator1, Me.mnuNewLog, Me.mnuOpenMapLog, Me.mnuVerboseLogFile, Me.ToolStripSeparator10, Me.mnuExit})
        Me.FileToolStripMenuItem1.Name = "FileToolStripMenuItem1"
        Me.FileToolStripMenuItem1.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem1.Text = "&File"
        '
        'mnuLoadSettings
        '
        Me.mnuLoadSettings.Image = CType(resources.GetObject("mnuLoadSettings.Image"), System.Drawing.Image)
        Me.mnuLoadSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuLoadSettings.Name = "mnuLoadSettings"
        Me.mnuLoadSettings.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuLoadSettings.ShowShortcutKeys = False
        Me.mnuLoadSettings.Size = New System.Drawing.Size(175, 22)
        Me.mnuLoadSettings.Text = "Load Settings"
        '
        'mnuLoadSettingsFileSelect
        '
        Me.mnuLoadSettingsFileSelect.Name = "mnuLoadSettingsFileSelect"
        Me.mnuLoadSettingsFileSelect.Size = New System.Drawing.Size(175, 22)
        Me.mnuLoadSettingsFileSelect.Text = "Load Settings File..."
        '
        'mnuSaveSettings
        '
        Me.mnuSaveSettings.Name = "mnuSaveSettings"
        Me.mnuSaveSettings.Size = New System.Drawing.Size(175, 22)
        Me.mnuSaveSettings.Text = "Save Settings"
        '
        'mnuSaveSettingsFileSelect
        '
        Me.mnuSaveSettingsFileSelect.Name = "mnuSaveSettingsFileSelect"
        Me.mnuSaveSettingsFileSelect.Size = New System.Drawing.Size(175, 22)
        Me.mnuSaveSettingsFileSelect.Text = "Save Settings File..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(172, 6)
        '
        'mnuNewLog
        '
        Me.mnuNewLog.Name = "mnuNewLog"
        Me.mnuNewLog.Size = New System.Drawing.Size(175, 22)
        Me.mnuNewLog.Text = "New Log File"
        '
        'mnuOpenMapLog
        '
        Me.mnuOpenMapLog.Name = "mnuOpenMapLog"
        Me.mnuOpenMapLog.Size = New System.Drawing.Size(175, 22)
        Me.mnuOpenMapLog.Text = "Open Log File"
        '
        'mnuVerboseLogFile
        '
        Me.mnuVerboseLogFile.Name = "mnuVerboseLogFile"
        Me.mnuVerboseLogFile.Size = New System.Drawing.Size(175, 22)
        Me.mnuVerboseLogFile.Text = "Verbose Log File"
        Me.mnuVerboseLogFile.Visible = False
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(172, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(175, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuConfigure
        '
        Me.mnuConfigure.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBotConfigure, Me.ToolStripMenuItem1, Me.mnuCompass, Me.mnuDockConfigure, Me.KinectConfigureToolStripMenuItem, Me.mnuViewLM, Me.MapToolStripMenuItem, Me.mnuToolsOptions, Me.mnuBotPose, Me.mnuRangers, Me.EnableRecognizerToolStripMenuItem})
        Me.mnuConfigure.Name = "mnuConfigure"
        Me.mnuConfigure.Size = New System.Drawing.Size(72, 20)
        Me.mnuConfigure.Text = "&Configure"
        '
        'mnuBotConfigure
        '
        Me.mnuBotConfigure.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBotSelect, Me.ToolStripSeparator2, Me.mnuBotIP, Me.mnuBotPort, Me.mnuPassword, Me.ToolStripSeparator3, Me.mnuBotDiameter, Me.mnuMovementAccuracy, Me.mnuMaxTravel, Me.ToolStripSeparator4, Me.mnuBotAcceleration, Me.mnuVelocity, Me.mnuAngularVelocity, Me.mnuAngularAcceleration})
        Me.mnuBotConfigure.Name = "mnuBotConfigure"
        Me.mnuBotConfigure.Size = New System.Drawing.Size(148, 22)
        Me.mnuBotConfigure.Text = "Bot"
        '
        'mnuBotSelect
        '
        Me.mnuBotSelect.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuER1Selected, Me.mnuRoboRealmBotSelected})
        Me.mnuBotSelect.Name = "mnuBotSelect"
        Me.mnuBotSelect.Size = New System.Drawing.Size(185, 22)
        Me.mnuBotSelect.Text = "Bot Select"
        '
        'mnuER1Selected
        '
        Me.mnuER1Selected.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEnableBumperSwitches, Me.mnuEnableEvolutionIRs, Me.mnuEnableRangerAveraging})
        Me.mnuER1Selected.Name = "mnuER1Selected"
        Me.mnuER1Selected.Size = New System.Drawing.Size(156, 22)
        Me.mnuER1Selected.Text = "ER1"
        '
        'mnuEnableBumperSwitches
        '
        Me.mnuEnableBumperSwitches.Name = "mnuEnableBumperSwitches"
        Me.mnuEnableBumperSwitches.Size = New System.Drawing.Size(206, 22)
        Me.mnuEnableBumperSwitches.Text = "Enable Bumper Switches"
        '
        'mnuEnableEvolutionIRs
        '
        Me.mnuEnableEvolutionIRs.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdjustIR_Threshold})
        Me.mnuEnableEvolutionIRs.Name = "mnuEnableEvolutionIRs"
        Me.mnuEnableEvolutionIRs.Size = New System.Drawing.Size(206, 22)
        Me.mnuEnableEvolutionIRs.Text = "Enable Evolution IRs"
        '
        'mnuAdjustIR_Threshold
        '
        Me.mnuAdjustIR_Threshold.Name = "mnuAdjustIR_Threshold"
        Me.mnuAdjustIR_Threshold.Size = New System.Drawing.Size(177, 22)
        Me.mnuAdjustIR_Threshold.Text = "Adjust IR Threshold"
        '
        'mnuEnableRangerAveraging
        '
        Me.mnuEnableRangerAveraging.Name = "mnuEnableRangerAveraging"
        Me.mnuEnableRangerAveraging.Size = New System.Drawing.Size(206, 22)
        Me.mnuEnableRangerAveraging.Text = "Enable Ranger Averaging"
        Me.mnuEnableRangerAveraging.Visible = False
        '
        'mnuRoboRealmBotSelected
        '
        Me.mnuRoboRealmBotSelected.Name = "mnuRoboRealmBotSelected"
        Me.mnuRoboRealmBotSelected.Size = New System.Drawing.Size(156, 22)
        Me.mnuRoboRealmBotSelected.Text = "RoboRealm Bot"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(182, 6)
        '
        'mnuBotIP
        '
        Me.mnuBotIP.Name = "mnuBotIP"
        Me.mnuBotIP.Size = New System.Drawing.Size(185, 22)
        Me.mnuBotIP.Text = "Bot IP Address"
        '
        'mnuBotPort
        '
        Me.mnuBotPort.Name = "mnuBotPort"
        Me.mnuBotPort.Size = New System.Drawing.Size(185, 22)
        Me.mnuBotPort.Text = "Port"
        '
        'mnuPassword
        '
        Me.mnuPassword.Name = "mnuPassword"
        Me.mnuPassword.Size = New System.Drawing.Size(185, 22)
        Me.mnuPassword.Text = "Password"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(182, 6)
        '
        'mnuBotDiameter
        '
        Me.mnuBotDiameter.Name = "mnuBotDiameter"
        Me.mnuBotDiameter.Size = New System.Drawing.Size(185, 22)
        Me.mnuBotDiameter.Text = "Bot Diameter"
        '
        'mnuMovementAccuracy
        '
        Me.mnuMovementAccuracy.Name = "mnuMovementAccuracy"
        Me.mnuMovementAccuracy.Size = New System.Drawing.Size(185, 22)
        Me.mnuMovementAccuracy.Text = "Movement Accuracy"
        Me.mnuMovementAccuracy.Visible = False
        '
        'mnuMaxTravel
        '
        Me.mnuMaxTravel.Name = "mnuMaxTravel"
        Me.mnuMaxTravel.Size = New System.Drawing.Size(185, 22)
        Me.mnuMaxTravel.Text = "Max Travel"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(182, 6)
        '
        'mnuBotAcceleration
        '
        Me.mnuBotAcceleration.Name = "mnuBotAcceleration"
        Me.mnuBotAcceleration.Size = New System.Drawing.Size(185, 22)
        Me.mnuBotAcceleration.Text = "Acceleration"
        '
        'mnuVelocity
        '
        Me.mnuVelocity.Name = "mnuVelocity"
        Me.mnuVelocity.Size = New System.Drawing.Size(185, 22)
        Me.mnuVelocity.Text = "Velocity"
        '
        'mnuAngularVelocity
        '
        Me.mnuAngularVelocity.Name = "mnuAngularVelocity"
        Me.mnuAngularVelocity.Size = New System.Drawing.Size(185, 22)
        Me.mnuAngularVelocity.Text = "Angular Velocity"
        '
        'mnuAngularAcceleration
        '
        Me.mnuAngularAcceleration.Name = "mnuAngularAcceleration"
        Me.mnuAngularAcceleration.Size = New System.Drawing.Size(185, 22)
        Me.mnuAngularAcceleration.Text = "Angular Acceleration"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCameraResolution, Me.mnuCameraFOV, Me.mnuCameraOffset})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(148, 22)
        Me.ToolStripMenuItem1.Text = "Camera"
        '
        'mnuCameraResolution
        '
        Me.mnuCameraResolution.Name = "mnuCameraResolution"
        Me.mnuCameraResolution.Size = New System.Drawing.Size(130, 22)
        Me.mnuCameraResolution.Text = "Resolution"
        '
        'mnuCameraFOV
        '
        Me.mnuCameraFOV.Name = "mnuCameraFOV"
        Me.mnuCameraFOV.Size = New System.Drawing.Size(130, 22)
        Me.mnuCameraFOV.Text = "FOV"
        '
        'mnuCameraOffset
        '
        Me.mnuCameraOffset.Name = "mnuCameraOffset"
        Me.mnuCameraOffset.Size = New System.Drawing.Size(130, 22)
        Me.mnuCameraOffset.Text = "Offset"
        '
        'mnuCompass
        '
        Me.mnuCompass.Name = "mnuCompass"
        Me.mnuCompass.Size = New System.Drawing.Size(148, 22)
        Me.mnuCompass.Text = "Compass"
        '
        'mnuDockConfigure
        '
        Me.mnuDockConfigure.Name = "mnuDockConfigure"
        Me.mnuDockConfigure.Size = New System.Drawing.Size(148, 22)
        Me.mnuDockConfigure.Text = "Dock"
        '
        'KinectConfigureToolStripMenuItem
        '
        Me.KinectConfigureToolStripMenuItem.Name = "KinectConfigureToolStripMenuItem"
        Me.KinectConfigureToolStripMenuItem.Size = New System.Drawing.Size(148, 22)
        Me.KinectConfigureToolStripMenuItem.Text = "Kinect"
        '
        'mnuViewLM
        '
        Me.mnuViewLM.Name = "mnuViewLM"
        Me.mnuViewLM.Size = New System.Drawing.Size(148, 22)
        Me.mnuViewLM.Text = "Landmark"
        '
        'MapToolStripMenuItem
        '
        Me.MapToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenMap, Me.mnuEditMap, Me.mnuSaveMap, Me.mnuGridSize, Me.mnuUnits})
        Me.MapToolStripMenuItem.Name = "MapToolStripMenuItem"
        Me.MapToolStripMenuItem.Size = New System.Drawing.Size(148, 22)
        Me.MapToolStripMenuItem.Text = "&Map"
        '
        'mnuOpenMap
        '
        Me.mnuOpenMap.Name = "mnuOpenMap"
        Me.mnuOpenMap.Size = New System.Drawing.Size(165, 22)
        Me.mnuOpenMap.Text = "&Open Map"
        '
        'mnuEditMap
        '
        Me.mnuEditMap.Name = "mnuEditMap"
        Me.mnuEditMap.Size = New System.Drawing.Size(165, 22)
        Me.mnuEditMap.Text = "Edit Map"
        '
        'mnuSaveMap
        '
        Me.mnuSaveMap.Image = CType(resources.GetObject("mnuSaveMap.Image"), System.Drawing.Image)
        Me.mnuSaveMap.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuSaveMap.Name = "mnuSaveMap"
        Me.mnuSaveMap.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuSaveMap.Size = New System.Drawing.Size(165, 22)
        Me.mnuSaveMap.Text = "&Save Map"
        '
        'mnuGridSize
        '
        Me.mnuGridSize.Name = "mnuGridSize"
        Me.mnuGridSize.Size = New System.Drawing.Size(165, 22)
        Me.mnuGridSize.Text = "Grid Size"
        '
        'mnuUnits
        '
        Me.mnuUnits.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMapUnits})
        Me.mnuUnits.Name = "mnuUnits"
        Me.mnuUnits.Size = New System.Drawing.Size(165, 22)
        Me.mnuUnits.Text = "Grid Units"
        '
        'mnuMapUnits
        '
        Me.mnuMapUnits.Name = "mnuMapUnits"
        Me.mnuMapUnits.Size = New System.Drawing.Size(121, 23)
        Me.mnuMapUnits.Text = "inch"
        '
        'mnuToolsOptions
        '
        Me.mnuToolsOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuShowDebugGraphics, Me.mnuSimulatedMovement, Me.mnuRecognitionTime, Me.mnuMidCourseCorrection, Me.mnuEnableLocalizationWhileMoving, Me.mnuLocalVideoDelay, Me.mnuAllowRoboRealmToControlBot, Me.mnuMute, Me.mnuNewsURL, Me.mnuWeatherURL, Me.mnuPCVoice, Me.mnuVoiceCommandEnable, Me.mnuLogFileEnable, Me.mnuXYMotion})
        Me.mnuToolsOptions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuToolsOptions.Name = "mnuToolsOptions"
        Me.mnuToolsOptions.Size = New System.Drawing.Size(148, 22)
        Me.mnuToolsOptions.Text = "&Options"
        '
        'mnuShowDebugGraphics
        '
        Me.mnuShowDebugGraphics.Name = "mnuShowDebugGraphics"
        Me.mnuShowDebugGraphics.Size = New System.Drawing.Size(249, 22)
        Me.mnuShowDebugGraphics.Text = "Show Debug Graphics"
        '
        'mnuSimulatedMovement
        '
        Me.mnuSimulatedMovement.Name = "mnuSimulatedMovement"
        Me.mnuSimulatedMovement.Size = New System.Drawing.Size(249, 22)
        Me.mnuSimulatedMovement.Text = "Simulated Movement"
        '
        'mnuRecognitionTime
        '
        Me.mnuRecognitionTime.AutoToolTip = True
        Me.mnuRecognitionTime.Name = "mnuRecognitionTime"
        Me.mnuRecognitionTime.Size = New System.Drawing.Size(249, 22)
        Me.mnuRecognitionTime.Text = "Visual Localization Time"
        Me.mnuRecognitionTime.ToolTipText = "Sets maximum time for visual localization"
        '
        'mnuMidCourseCorrection
        '
        Me.mnuMidCourseCorrection.Name = "mnuMidCourseCorrection"
        Me.mnuMidCourseCorrection.Size = New System.Drawing.Size(249, 22)
        Me.mnuMidCourseCorrection.Text = "Mid Course Correction"
        Me.mnuMidCourseCorrection.ToolTipText = "Requires Kinect sensor.  Requires slow velocity and/or fast PC"
        '
        'mnuEnableLocalizationWhileMoving
        '
        Me.mnuEnableLocalizationWhileMoving.Name = "mnuEnableLocalizationWhileMoving"
        Me.mnuEnableLocalizationWhileMoving.Size = New System.Drawing.Size(249, 22)
        Me.mnuEnableLocalizationWhileMoving.Text = "Localization While Moving"
        '
        'mnuLocalVideoDelay
        '
        Me.mnuLocalVideoDelay.Name = "mnuLocalVideoDelay"
        Me.mnuLocalVideoDelay.Size = New System.Drawing.Size(249, 22)
        Me.mnuLocalVideoDelay.Text = "Local Video Delay"
        Me.mnuLocalVideoDelay.Visible = False
        '
        'mnuAllowRoboRealmToControlBot
        '
        Me.mnuAllowRoboRealmToControlBot.Name = "mnuAllowRoboRealmToControlBot"
        Me.mnuAllowRoboRealmToControlBot.Size = New System.Drawing.Size(249, 22)
        Me.mnuAllowRoboRealmToControlBot.Text = "Allow RoboRealm To Control Bot"
        '
        'mnuMute
        '
        Me.mnuMute.Name = "mnuMute"
        Me.mnuMute.Size = New System.Drawing.Size(249, 22)
        Me.mnuMute.Text = "Mute"
        '
        'mnuNewsURL
        '
        Me.mnuNewsURL.Name = "mnuNewsURL"
        Me.mnuNewsURL.Size = New System.Drawing.Size(249, 22)
        Me.mnuNewsURL.Text = "News URL"
        '
        'mnuWeatherURL
        '
        Me.mnuWeatherURL.Name = "mnuWeatherURL"
        Me.mnuWeatherURL.Size = New System.Drawing.Size(249, 22)
        Me.mnuWeatherURL.Text = "Weather URL"
        '
        'mnuPCVoice
        '
        Me.mnuPCVoice.AutoToolTip = True
        Me.mnuPCVoice.Name = "mnuPCVoice"
        Me.mnuPCVoice.Size = New System.Drawing.Size(249, 22)
        Me.mnuPCVoice.Text = "PC Voice"
        Me.mnuPCVoice.ToolTipText = "Speak directly from the PC, rather than through the robot hardware."
        '
        'mnuVoiceCommandEnable
        '
        Me.mnuVoiceCommandEnable.Checked = True
        Me.mnuVoiceCommandEnable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuVoiceCommandEnable.Name = "mnuVoiceCommandEnable"
        Me.mnuVoiceCommandEnable.Size = New System.Drawing.Size(249, 22)
        Me.mnuVoiceCommandEnable.Text = "Voice Command Enable"
        Me.mnuVoiceCommandEnable.ToolTipText = "Voice Recognition Must Also Be Enabled and Running On PC."
        '
        'mnuLogFileEnable
        '
        Me.mnuLogFileEnable.Checked = True
        Me.mnuLogFileEnable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLogFileEnable.Name = "mnuLogFileEnable"
        Me.mnuLogFileEnable.Size = New System.Drawing.Size(249, 22)
        Me.mnuLogFileEnable.Text = "Log File Enable"
        '
        'mnuXYMotion
        '
        Me.mnuXYMotion.Name = "mnuXYMotion"
        Me.mnuXYMotion.Size = New System.Drawing.Size(249, 22)
        Me.mnuXYMotion.Text = "XY Motion"
        Me.mnuXYMotion.ToolTipText = "Less accurate movement / slower maximum movement speed / fewer movements required" & _
    ""
        '
        'mnuBotPose
        '
        Me.mnuBotPose.Name = "mnuBotPose"
        Me.mnuBotPose.Size = New System.Drawing.Size(148, 22)
        Me.mnuBotPose.Text = "Pose"
        '
        'mnuRangers
        '
        Me.mnuRangers.Name = "mnuRangers"
        Me.mnuRangers.Size = New System.Drawing.Size(148, 22)
        Me.mnuRangers.Text = "Range Finders"
        '
        'EnableRecognizerToolStripMenuItem
        '
        Me.EnableRecognizerToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEnableBotRCC, Me.mnuEnableLocalRCC, Me.mnuEnableLocalRR, Me.mnuEnableGotAGlyph, Me.mnuEnableAVM})
        Me.EnableRecognizerToolStripMenuItem.Name = "EnableRecognizerToolStripMenuItem"
        Me.EnableRecognizerToolStripMenuItem.Size = New System.Drawing.Size(148, 22)
        Me.EnableRecognizerToolStripMenuItem.Text = "Recognizer"
        '
        'mnuEnableBotRCC
        '
        Me.mnuEnableBotRCC.Name = "mnuEnableBotRCC"
        Me.mnuEnableBotRCC.Size = New System.Drawing.Size(204, 22)
        Me.mnuEnableBotRCC.Text = "Enable Bot RCC"
        '
        'mnuEnableLocalRCC
        '
        Me.mnuEnableLocalRCC.Name = "mnuEnableLocalRCC"
        Me.mnuEnableLocalRCC.Size = New System.Drawing.Size(204, 22)
        Me.mnuEnableLocalRCC.Text = "Enable Local RCC"
        '
        'mnuEnableLocalRR
        '
        Me.mnuEnableLocalRR.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEnableYRotation})
        Me.mnuEnableLocalRR.Name = "mnuEnableLocalRR"
        Me.mnuEnableLocalRR.Size = New System.Drawing.Size(204, 22)
        Me.mnuEnableLocalRR.Text = "Enable Local RoboRealm"
        '
        'mnuEnableYRotation
        '
        Me.mnuEnableYRotation.Name = "mnuEnableYRotation"
        Me.mnuEnableYRotation.Size = New System.Drawing.Size(167, 22)
        Me.mnuEnableYRotation.Text = "Enable Y Rotation"
        '
        'mnuEnableGotAGlyph
        '
        Me.mnuEnableGotAGlyph.Name = "mnuEnableGotAGlyph"
        Me.mnuEnableGotAGlyph.Size = New System.Drawing.Size(204, 22)
        Me.mnuEnableGotAGlyph.Text = "Enable GotAGlyph"
        '
        'mnuEnableAVM
        '
        Me.mnuEnableAVM.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRangeCalibration})
        Me.mnuEnableAVM.Name = "mnuEnableAVM"
        Me.mnuEnableAVM.Size = New System.Drawing.Size(204, 22)
        Me.mnuEnableAVM.Text = "Enable AVM"
        '
        'mnuRangeCalibration
        '
        Me.mnuRangeCalibration.Name = "mnuRangeCalibration"
        Me.mnuRangeCalibration.Size = New System.Drawing.Size(168, 22)
        Me.mnuRangeCalibration.Text = "Range Calibration"
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewDebug, Me.mnuLocalize, Me.mnuSLAM, Me.mnuDock})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(48, 20)
        Me.mnuTools.Text = "&Tools"
        '
        'mnuViewDebug
        '
        Me.mnuViewDebug.Name = "mnuViewDebug"
        Me.mnuViewDebug.Size = New System.Drawing.Size(133, 22)
        Me.mnuViewDebug.Text = "Debug Info"
        '
        'mnuLocalize
        '
        Me.mnuLocalize.Name = "mnuLocalize"
        Me.mnuLocalize.Size = New System.Drawing.Size(133, 22)
        Me.mnuLocalize.Text = "Localize"
        '
        'mnuSLAM
        '
        Me.mnuSLAM.Name = "mnuSLAM"
        Me.mnuSLAM.Size = New System.Drawing.Size(133, 22)
        Me.mnuSLAM.Text = "SLAM"
        '
        'mnuDock
        '
        Me.mnuDock.Name = "mnuDock"
        Me.mnuDock.Size = New System.Drawing.Size(133, 22)
        Me.mnuDock.Text = "Dock"
        '
        'HelpToolStripMenuItem1
        '
        Me.HelpToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.toolStripSeparator5, Me.mnuAbout})
        Me.HelpToolStripMenuItem1.Name = "HelpToolStripMenuItem1"
        Me.HelpToolStripMenuItem1.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem1.Text = "&Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(122, 22)
        Me.mnuHelpContents.Text = "&Contents"
        '
        'toolStripSeparator5
        '
        Me.toolStripSeparator5.Name = "toolStripSeparator5"
        Me.toolStripSeparator5.Size = New System.Drawing.Size(119, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(122, 22)
        Me.mnuAbout.Text = "&About..."
        '
        'StatusStrip2
        '
        Me.StatusStrip2.AllowMerge = False
        Me.StatusStrip2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.StatusStrip2.AutoSize = False
        Me.StatusStrip2.BackColor = System.Drawing.Color.LightGray
        Me.StatusStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusDriving})
        Me.StatusStrip2.Location = New System.Drawing.Point(0, 631)
        Me.StatusStrip2.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.ShowItemToolTips = True
        Me.StatusStrip2.Size = New System.Drawing.Size(901, 22)
        Me.StatusStrip2.TabIndex = 36
        Me.StatusStrip2.Text = "StatusStrip2"
        '
        'StatusDriving
        '
        Me.StatusDriving.AutoToolTip = True
        Me.StatusDriving.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.StatusDriving.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.StatusDriving.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusDriving.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.StatusDriving.Margin = New System.Windows.Forms.Padding(0, 3, 5, 2)
        Me.StatusDriving.Name = "StatusDriving"
        Me.StatusDriving.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.StatusDriving.Size = New System.Drawing.Size(881, 17)
        Me.StatusDriving.Spring = True
        Me.StatusDriving.Text = "STATUS:"
        Me.StatusDriving.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StatusDriving.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.StatusDriving.ToolTipText = "TorreRio Status / Click to update Battery Voltage"
        '
        'OpenFD
        '
        Me.OpenFD.FileName = "OpenFileDialog1"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'toolStripSeparator7
        '
        Me.toolStripSeparator7.Name = "toolStripSeparator7"
        Me.toolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackColor = System.Drawing.Color.LightSteelBlue
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenToolStripButton, Me.SaveToolStripButton, Me.toolStripSeparator6, Me.toolStripSeparator7, Me.HelpToolStripButton, Me.ToolStripButton1})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(901, 25)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 32
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'OpenToolStripButton
        '
        Me.OpenToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OpenToolStripButton.Image = CType(resources.GetObject("OpenToolStripButton.Image"), System.Drawing.Image)
        Me.OpenToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenToolStripButton.Name = "OpenToolStripButton"
        Me.OpenToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.OpenToolStripButton.Text = "&Open"
        '
        'SaveToolStripButton
        '
        Me.SaveToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SaveToolStripButton.Image = CType(resources.GetObject("SaveToolStripButton.Image"), System.Drawing.Image)
        Me.SaveToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveToolStripButton.Name = "SaveToolStripButton"
        Me.SaveToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SaveToolStripButton.Text = "&Save"
        Me.SaveToolStripButton.ToolTipText = "Save Settings."
        '
        'HelpToolStripButton
        '
        Me.HelpToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HelpToolStripButton.Image = CType(resources.GetObject("HelpToolStripButton.Image"), System.Drawing.Image)
        Me.HelpToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HelpToolStripButton.Name = "HelpToolStripButton"
        Me.HelpToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.HelpToolStripButton.Text = "He&lp"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        Me.ToolStripButton1.Visible = False
        '
        'updnOrientation
        '
        Me.updnOrientation.BackColor = System.Drawing.Color.LightYellow
        Me.updnOrientation.CausesValidation = False
        Me.updnOrientation.InterceptArrowKeys = False
        Me.updnOrientation.Location = New System.Drawing.Point(234, 28)
        Me.updnOrientation.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.updnOrientation.Maximum = New Decimal(New Integer() {361, 0, 0, 0})
        Me.updnOrientation.Minimum = New Decimal(New Integer() {5, 0, 0, -2147483648})
        Me.updnOrientation.Name = "updnOrientation"
        Me.updnOrientation.Size = New System.Drawing.Size(48, 21)
        Me.updnOrientation.TabIndex = 64
        '
        'lblupdnOrientation
        '
        Me.lblupdnOrientation.AutoSize = True
        Me.lblupdnOrientation.BackColor = System.Drawing.Color.Green
        Me.lblupdnOrientation.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblupdnOrientation.ForeColor = System.Drawing.Color.Yellow
        Me.lblupdnOrientation.Location = New System.Drawing.Point(148, 30)
        Me.lblupdnOrientation.Name = "lblupdnOrientation"
        Me.lblupdnOrientation.Size = New System.Drawing.Size(89, 17)
        Me.lblupdnOrientation.TabIndex = 66
        Me.lblupdnOrientation.Text = "Orientation"
        '
        'MapContextMenu
        '
        Me.MapContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLocalizeContext})
        Me.MapContextMenu.Name = "MapContextMenu"
        Me.MapContextMenu.Size = New System.Drawing.Size(117, 26)
        '
        'mnuLocalizeContext
        '
        Me.mnuLocalizeContext.Name = "mnuLocalizeContext"
        Me.mnuLocalizeContext.Size = New System.Drawing.Size(116, 22)
        Me.mnuLocalizeContext.Text = "Localize"
        '
        'picDestination
        '
        Me.picDestination.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picDestination.Image = CType(resources.GetObject("picDestination.Image"), System.Drawing.Image)
        Me.picDestination.Location = New System.Drawing.Point(295, 24)
        Me.picDestination.Margin = New System.Windows.Forms.Padding(0)
        Me.picDestination.Name = "picDestination"
        Me.picDestination.Size = New System.Drawing.Size(24, 23)
        Me.picDestination.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picDestination.TabIndex = 67
        Me.picDestination.TabStop = False
        Me.picDestination.Tag = "Set Destination"
        '
        'picBot
        '
        Me.picBot.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picBot.Image = CType(resources.GetObject("picBot.Image"), System.Drawing.Image)
        Me.picBot.Location = New System.Drawing.Point(109, 24)
        Me.picBot.Margin = New System.Windows.Forms.Padding(0)
        Me.picBot.Name = "picBot"
        Me.picBot.Size = New System.Drawing.Size(24, 23)
        Me.picBot.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picBot.TabIndex = 68
        Me.picBot.TabStop = False
        '
        'picPause
        '
        Me.picPause.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picPause.Image = CType(resources.GetObject("picPause.Image"), System.Drawing.Image)
        Me.picPause.InitialImage = CType(resources.GetObject("picPause.InitialImage"), System.Drawing.Image)
        Me.picPause.Location = New System.Drawing.Point(334, 24)
        Me.picPause.Margin = New System.Windows.Forms.Padding(0)
        Me.picPause.Name = "picPause"
        Me.picPause.Size = New System.Drawing.Size(26, 23)
        Me.picPause.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picPause.TabIndex = 69
        Me.picPause.TabStop = False
        '
        'picStop
        '
        Me.picStop.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picStop.Image = CType(resources.GetObject("picStop.Image"), System.Drawing.Image)
        Me.picStop.InitialImage = CType(resources.GetObject("picStop.InitialImage"), System.Drawing.Image)
        Me.picStop.Location = New System.Drawing.Point(375, 24)
        Me.picStop.Margin = New System.Windows.Forms.Padding(0)
        Me.picStop.Name = "picStop"
        Me.picStop.Size = New System.Drawing.Size(26, 23)
        Me.picStop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picStop.TabIndex = 52
        Me.picStop.TabStop = False
        '
        'myMap
        '
        Me.myMap.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.myMap.Cursor = System.Windows.Forms.Cursors.Hand
        Me.myMap.Image = CType(resources.GetObject("myMap.Image"), System.Drawing.Image)
        Me.myMap.InitialImage = CType(resources.GetObject("myMap.InitialImage"), System.Drawing.Image)
        Me.myMap.Location = New System.Drawing.Point(32, 64)
        Me.myMap.Name = "myMap"
        Me.myMap.Size = New System.Drawing.Size(400, 400)
        Me.myMap.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.myMap.TabIndex = 0
        Me.myMap.TabStop = False
        '
        'timerWatchDog
        '
        Me.timerWatchDog.Interval = 60000
        '
        'TorreRioClass
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(901, 653)
        Me.Controls.Add(Me.StatusStrip2)
        Me.Controls.Add(Me.picDestination)
        Me.Controls.Add(Me.picBot)
        Me.Controls.Add(Me.picPause)
        Me.Controls.Add(Me.picStop)
        Me.Controls.Add(Me.updnOrientation)
        Me.Controls.Add(Me.lblupdnOrientation)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.myMap)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(2000, 2000)
        Me.Name = "TorreRioClass"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "TorreRio Version {0}.{1:0}"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip2.ResumeLayout(False)
        Me.StatusStrip2.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MapContextMenu.ResumeLayout(False)
        CType(Me.picDestination, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBot, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPause, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picStop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.myMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
End Namespace
