' Handles the main form's configuration and tools menus. Each click handler either flips a checked
' menu item and copies its state into a matching Boolean field, or prompts with InputBox and
' stores a validated number in a shared field. Most handlers then set boolSettingsChanged and call
' subRedraw(tbpBotPose) so the display follows the new value. subConfigure_Click rebuilds the
' Configure menu labels from those same fields each time the menu is clicked, so a value stored by
' any handler shows up the next time that menu is opened. Some handlers also send the change to
' the bot through ftnER1_Communicate or ftnSendCommand, or recompute derived values through
' subBotSpeedCalculations or subConvertMapToArray. Nearly every handler starts with On Error
' Resume Next, so a failed conversion or call is skipped and the rest of the handler still runs.
Option Strict Off
Option Explicit On

Imports System
Imports System.Convert
Imports System.Math
Imports System.IO.Ports
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic
Imports System.Speech
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports Microsoft.Kinect
Imports Phidgets.Events
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.CV.CvEnum



Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

    ' MenuConfigure ****************************************************
#Region "MenuConfigure"
        ''' <summary>
        ''' Runs when the Configure menu is clicked and refreshes it from the current fields.
        ''' Graying only changes ForeColor, not Enabled, so a gray item can still be clicked and its
        ''' handler still runs.
        ''' </summary>
        Private Sub subConfigure_Click(sender As Object, e As System.EventArgs) Handles mnuConfigure.Click

        ' Make Unused Menu Items Gray
        If boolER1Selected Then
            ' The IP, port and XY motion items apply only to the ER1 bot, so they are black only
            ' while boolER1Selected is set.
            mnuBotIP.ForeColor = Color.Black
            mnuBotPort.ForeColor = Color.Black
            mnuXYMotion.ForeColor = Color.Black
        Else
            mnuBotIP.ForeColor = Color.LightGray
            mnuBotPort.ForeColor = Color.LightGray
            mnuXYMotion.ForeColor = Color.LightGray
        End If

        ' Change the Robot type in the Menu

        If boolER1Selected Then
            ' If neither bot flag is set, neither branch runs and the label keeps whatever text it
            ' last had.
            mnuBotSelect.Text = "Bot Select                   (ER1)"
        ElseIf boolRoboRealmBotSelected Then
            mnuBotSelect.Text = "Bot Select                   (RR Bot)"
        End If

        ' See if video device is enabled
        '    If not, then make camera Menu sections all gray.
        If ftnVisualRecognizerEnabled() Then
            ' The camera items depend on the visual recognizer, so they are shown in black only
            ' when ftnVisualRecognizerEnabled returns True.
            mnuCameraFOV.ForeColor = Color.Black
            mnuCameraOffset.ForeColor = Color.Black
            mnuCameraResolution.ForeColor = Color.Black
            mnuRecognitionTime.ForeColor = Color.Black
        Else
            mnuCameraFOV.ForeColor = Color.LightGray
            mnuCameraOffset.ForeColor = Color.LightGray
            mnuCameraResolution.ForeColor = Color.LightGray
            mnuRecognitionTime.ForeColor = Color.LightGray
        End If

        If boolKinectConnected Then
            ' Mid-course correction is shown in black only while a Kinect is reported connected.
            mnuMidCourseCorrection.ForeColor = Color.Black
        Else
            mnuMidCourseCorrection.ForeColor = Color.LightGray
        End If

        ' Display the Configuration
        mnuBotIP.Text = "Bot IP Address            (" + ipRobot_IPAddress.ToString + ")"
        ' Each label puts the current value in parentheses after padded text. The spaces only line
        ' the values up visually in the menu font.
        mnuBotPort.Text = "Bot Port                      (" & intRobot_Port & ")"
        ' Int floors rather than rounds. For example X = 123.7, Y = -4.2 and Orientation = 90.9
        ' display as "(123, -5    90)".
        mnuBotPose.Text = "Pose                      (" + CStr(Int(tbpBotPose.Location.X)) + ", " + CStr(Int(tbpBotPose.Location.Y)) + "    " + CStr(Int(tbpBotPose.Orientation)) + ")"
        mnuBotDiameter.Text = "Bot Diameter                (" & sngBotDiameter & ")"
        ' The resolution is floored the same way, so the label shows whole pixel counts even if
        ' the stored X or Y has a fraction.
        mnuCameraResolution.Text = "Camera Resolution       (" + CStr(Int(ticCameraResolution.X)) + ", " + CStr(Int(ticCameraResolution.Y)) + ")"
        mnuCameraFOV.Text = "Camera FOV                 (" & sngCameraFOV & ")"   'sngCameraFOV is an angle in degrees which represent the vidoes view of the window
        mnuCameraOffset.Text = "Camera Offset              (" & sngCameraOffset & ")"
        mnuMovementAccuracy.Text = "Movement Accuracy     (" + CStr(sngBotMovementAccuracy) + ")"
        mnuMaxTravel.Text = "Max Travel                    (" + CStr(sngMaxTravel) + ")"
        mnuBotAcceleration.Text = "Acceleration                  (" + CStr(sngBotLinearAcceleration) + ")"
        mnuVelocity.Text = "Velocity                          (" + CStr(sngBotLinearVelocity) + ")"
        mnuAngularVelocity.Text = "Angular Velocity             (" + CStr(sngBotAngularVelocity) + ")"
        mnuAngularAcceleration.Text = "Angular Acceleration      (" + CStr(sngBotAngularAcceleration) + ")"
        mnuRecognitionTime.Text = "Visual Localization Time  (" & sngLocalizationTime & ")"
        mnuLocalVideoDelay.Text = "Local Video Delay            (" & sngStartOfMoveDelay & ")"
        mnuGridSize.Text = "Grid Size      (" + CStr(sngGridSize) + ")"

    End Sub
#End Region

    ' MenuER1Selected ****************************************************
#Region "MenuER1Selected"
    ''' <summary>
    ''' Toggles ER1 as the bot type. Exclusion works in one direction only: checking ER1 clears the
    ''' RoboRealm bot, but unchecking ER1 leaves both bots unchecked.
    ''' </summary>
    Private Sub mnuER1Selected_Click(sender As Object, e As System.EventArgs) Handles mnuER1Selected.Click

        On Error Resume Next

        ' The menu check mark is flipped first and then copied into the field, so the check mark
        ' decides the new value.
        mnuER1Selected.Checked = Not (mnuER1Selected.Checked)
        boolER1Selected = mnuER1Selected.Checked

        ' Uncheck any other mutually EXCLUSIVE Bot Selection if this Bot was selected
        If boolER1Selected = True Then
            mnuRoboRealmBotSelected.Checked = False
            boolRoboRealmBotSelected = False
        End If

        ' The flag is set on every click, whether the bot was checked or unchecked.
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        ' DoEvents lets pending paint messages run so the redraw appears before the handler
        ' returns.
        Application.DoEvents()
    End Sub
#End Region

    ' MenuEnableBumperSwitches ****************************************************
#Region "MenuEnableBumperSwitches"
    ''' <summary>
    ''' Toggles bumper switch use for the ER1. Only the flag changes here; nothing is sent to the
    ''' bot.
    ''' </summary>
    Private Sub mnuEnableBumperSwitches_Click(sender As Object, e As System.EventArgs) Handles mnuEnableBumperSwitches.Click

        On Error Resume Next

        mnuEnableBumperSwitches.Checked = Not (mnuEnableBumperSwitches.Checked)
        boolEnableBumperSwitches_ER1 = mnuEnableBumperSwitches.Checked
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuEnableEvolutionIRs ****************************************************
#Region "MenuEnableEvolutionIRs"
    ''' <summary>
    ''' Toggles the ER1 Evolution IR sensors. When they are enabled, three commands are sent in
    ''' order: the stored threshold, then the flash setting, then "sense ir". Each waits for "OK"
    ''' and is passed 1000. Turning them off sends no command.
    ''' </summary>
    Private Sub mnuEnableEvolutionIRs_Click(sender As Object, e As System.EventArgs) Handles mnuEnableEvolutionIRs.Click

        On Error Resume Next

        mnuEnableEvolutionIRs.Checked = Not (mnuEnableEvolutionIRs.Checked)
        boolEnableEvolutionIR_ER1 = mnuEnableEvolutionIRs.Checked
        boolSettingsChanged = True
        ' The threshold is sent before sensing is started, so the sensors begin with the value
        ' held in intEvolution_IR_Threshold.
        If boolEnableEvolutionIR_ER1 Then ftnER1_Communicate("ir all threshold " & intEvolution_IR_Threshold, "OK", 1000)
        If boolEnableEvolutionIR_ER1 Then ftnER1_Communicate("ir all flash 7 ", "OK", 1000)
        If boolEnableEvolutionIR_ER1 Then ftnER1_Communicate("sense ir", "OK", 1000)


        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuAdjustERIRs_Threshold ****************************************************
#Region "MenuAdjustERIRs_Threshold"
    ''' <summary>
    ''' Prompts for the IR collision threshold and pushes it to the bot at once.
    ''' </summary>
    Private Sub mnuAdjustIR_Threshold_Click(sender As Object, e As System.EventArgs) Handles mnuAdjustIR_Threshold.Click
        Dim strNewVariable As String

        On Error Resume Next

        ' Str puts a leading space before a positive number, so the default shows as, for example,
        ' " 50". IsNumeric still accepts that text.
        strNewVariable = InputBox("Enter IR Collision Threshold (1-100) ", "IR Collision Threshold", Str(intEvolution_IR_Threshold))
        If strNewVariable <> "" And IsNumeric(strNewVariable) Then

            ' Int floors the entry, so "45.8" is stored as 45. Cancel returns an empty string and
            ' leaves the old value.
            intEvolution_IR_Threshold = Int(strNewVariable)
            boolSettingsChanged = True

            ' The threshold command is sent whenever a number is entered, whether or not the IR
            ' sensors are currently enabled.
            ftnER1_Communicate("ir all threshold " & intEvolution_IR_Threshold, "OK", 1000)

        End If

        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' menuEnableRangerAveraging ****************************************************
#Region "menuEnableRangerAveraging"
    ''' <summary>
    ''' Toggles range-finder averaging. Only the flag changes; the readings that use it are handled
    ''' elsewhere.
    ''' </summary>
    Private Sub mnuEnableRangerAveraging_Click(sender As Object, e As System.EventArgs) Handles mnuEnableRangerAveraging.Click

        On Error Resume Next

        mnuEnableRangerAveraging.Checked = Not (mnuEnableRangerAveraging.Checked)
        boolEnableRangerAveraging = mnuEnableRangerAveraging.Checked
        boolSettingsChanged = True

        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' Menu RoboRealmBotSelected ****************************************************
#Region "MenuRoboRealmBotSelected"
    ''' <summary>
    ''' Mirrors the ER1 handler. Checking the RoboRealm bot clears ER1, but unchecking it clears
    ''' nothing else.
    ''' </summary>
    Private Sub mnuRoboRealmBotSelected_Click(sender As Object, e As System.EventArgs) Handles mnuRoboRealmBotSelected.Click

        On Error Resume Next

        mnuRoboRealmBotSelected.Checked = Not (mnuRoboRealmBotSelected.Checked)
        boolRoboRealmBotSelected = mnuRoboRealmBotSelected.Checked

        ' Uncheck any other mutually EXCLUSIVE Bot Selection if this Bot was selected
        If boolRoboRealmBotSelected = True Then
            mnuER1Selected.Checked = False
            boolER1Selected = False
        End If
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuBotPort ****************************************************
#Region "MenuBotPort"
    ''' <summary>
    ''' Prompts for the bot's network port. Int floors the entry, so "8080.5" becomes 8080.
    ''' boolSettingsChanged is set even when the prompt is cancelled.
    ''' </summary>
    Private Sub mnuBotPort_Click(sender As Object, e As System.EventArgs) Handles mnuBotPort.Click
        Dim Address As String

        On Error Resume Next

        Address = InputBox("Enter Bot Port Address ", "Port Address", Str(intRobot_Port))
        If Address <> "" And IsNumeric(Address) Then

            intRobot_Port = Int(Address)
        End If
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuPassword ****************************************************
#Region "MenuPassword"
    Private Sub mnuPassword_Click(sender As Object, e As System.EventArgs) Handles mnuPassword.Click
        Dim Variable As String

        On Error Resume Next

        ' Cancel gives an empty string and accepting the prompt unchanged gives the placeholder
        ' "XXXXXXXX"; both keep the current password.
        Variable = InputBox("Enter password ", "Password", "XXXXXXXX")
        If Variable <> "" And Variable <> "XXXXXXXX" Then strPassword = Variable

        ' This flag is set even when Cancel or the placeholder kept the old password.
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuBotDiameter ****************************************************
#Region "MenuBotDiameter"
    ''' <summary>
    ''' Prompts for the bot diameter and keeps sngBotRadius at exactly half of it. For example, 40
    ''' gives a radius of 20.
    ''' </summary>
    Private Sub mnuBotDiameter_Click(sender As Object, e As System.EventArgs) Handles mnuBotDiameter.Click
        Dim Variable As String

        On Error Resume Next

        Variable = InputBox("Enter Bot Diameter ", "Bot Diameter", Str(sngBotDiameter))
        If Variable <> "" And IsNumeric(Variable) Then

            sngBotDiameter = Convert.ToSingle(Variable)
            sngBotRadius = sngBotDiameter / 2
        End If


        ' subConvertMapToArray runs after every prompt, including a cancelled one, so the map
        ' array is rebuilt after the radius is updated.
        subConvertMapToArray()

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuRangers ****************************************************
#Region "MenuRangers"
    ''' <summary>
    ''' Shows the range finder window and gives it focus. No setting is changed.
    ''' </summary>
    Private Sub mnuRangers_Click(sender As Object, e As System.EventArgs) Handles mnuRangers.Click

        ' Display frmRangeFinder
        On Error Resume Next

        frmRangeFinder.Visible = True
        frmRangeFinder.Focus()

    End Sub
#End Region

    ' MenuCameraResolution ****************************************************
#Region "MenuCameraResolution"
    ''' <summary>
    ''' Reads the camera resolution as "X, Y" text and parses it without IsNumeric. Any parse
    ''' failure is absorbed by On Error Resume Next.
    ''' </summary>
    Private Sub mnuCameraResolution_Click(sender As Object, e As System.EventArgs) Handles mnuCameraResolution.Click
        Dim Resolution As String
        Dim RString() As String

        On Error Resume Next

        ' The default text is built with Str, for example " 640,  480". The extra spaces are
        ' trimmed by the Int16 conversion.
        Resolution = InputBox("Enter Camera Resolution in the form 640, 480", "Camera Resolution", Str(ticCameraResolution.X) & ", " & Str(ticCameraResolution.Y))
        ' The padding supplies Y when only one number is typed: "800" becomes "800 , 480",
        ' giving X = 800 and Y = 480.
        Resolution = Resolution + " , 480" ' Add a default in case user's entry is only one coordinate
        ' A full entry such as "640, 480" becomes "640, 480 , 480", which splits into three parts.
        ' Only the first two are read, so the padding is ignored.
        RString = (Resolution.Split(","c))
        ' Convert.ToInt16 fails on fractions, on blanks and on values above 32767; the failing
        ' assignment is skipped and that coordinate keeps its old value. An empty entry therefore
        ' leaves X as is while Y becomes 480.
        ticCameraResolution.X = Convert.ToInt16(RString(0))
        ticCameraResolution.Y = Convert.ToInt16(RString(1))

        boolSettingsChanged = True
        subRedraw(tbpBotPose)

    End Sub
#End Region

    ' CameraFOVToolStripMenuItem ****************************************************
#Region "CameraFOVToolStripMenuItem"
    ''' <summary>
    ''' Prompts for the camera field of view, in degrees as the display comment says. Non-numeric or
    ''' empty input leaves the old value.
    ''' </summary>
    Private Sub CameraFOVToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles mnuCameraFOV.Click
        Dim CameraFOVstr As String
        On Error Resume Next

        CameraFOVstr = InputBox("Enter Camera Field Of View ", "Camera FOV", Str(sngCameraFOV))
        If CameraFOVstr <> "" And IsNumeric(CameraFOVstr) Then
            sngCameraFOV = Convert.ToSingle(CameraFOVstr)
        End If

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuCameraOffset ****************************************************
#Region "MenuCameraOffset"
    ''' <summary>
    ''' Prompts for the camera's offset from the bot's center and stores it as a Single.
    ''' </summary>
    Private Sub mnuCameraOffset_Click(sender As Object, e As System.EventArgs) Handles mnuCameraOffset.Click
        Dim CameraOffsetstr As String

        On Error Resume Next

        CameraOffsetstr = InputBox("Enter Camera Offset from center of Bot ", "Camera Offset", Str(sngCameraOffset))
        If CameraOffsetstr <> "" And IsNumeric(CameraOffsetstr) Then
            sngCameraOffset = Convert.ToSingle(CameraOffsetstr)
        End If

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuMaxTravel ****************************************************
#Region "MenuMaxTravel"
    ''' <summary>
    ''' Prompts for how far the bot may travel before localizing again. It only stores the value and
    ''' redraws.
    ''' </summary>
    Private Sub mnuMaxTravel_Click(sender As Object, e As System.EventArgs) Handles mnuMaxTravel.Click
        Dim MaxTravelstr As String

        On Error Resume Next

        MaxTravelstr = InputBox("Enter Maximum Distance the Bot should travel before Localizing ", "Max Travel", Str(sngMaxTravel))
        If MaxTravelstr <> "" And IsNumeric(MaxTravelstr) Then
            sngMaxTravel = Convert.ToSingle(MaxTravelstr)
        End If

        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuAcceleration ****************************************************
#Region "MenuAcceleration"
    ''' <summary>
    ''' Prompts for linear acceleration in centimeters per second squared. A zero or negative entry
    ''' such as -5 is stored as 1.
    ''' </summary>
    Private Sub mnuAcceleration_Click(sender As Object, e As System.EventArgs) Handles mnuBotAcceleration.Click
        Dim sngBotLinearAccelerationStr As String

        On Error Resume Next

        sngBotLinearAccelerationStr = InputBox("Enter the Bot Acceleration in centimeters per second /second ", "Acceleration", Str(sngBotLinearAcceleration))
        If sngBotLinearAccelerationStr <> "" And IsNumeric(sngBotLinearAccelerationStr) Then
            sngBotLinearAcceleration = Convert.ToSingle(sngBotLinearAccelerationStr)
            If sngBotLinearAcceleration <= 0 Then sngBotLinearAcceleration = 1  ' Set a minimum to avoid divide by zero errors
        End If

        ' subBotSpeedCalculations is rerun after each of the four speed settings changes, so any
        ' values it derives follow the new figure. It also runs on Cancel.
        subBotSpeedCalculations()

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' Velocity ****************************************************
#Region "Velocity"
    ''' <summary>
    ''' Prompts for linear velocity, recomputes the speed values and sends the new velocity to the
    ''' bot.
    ''' </summary>
    Private Sub mnuVelocity_Click(sender As Object, e As System.EventArgs) Handles mnuVelocity.Click
        Dim sngBotLinearVelocityStr As String

        On Error Resume Next

        sngBotLinearVelocityStr = InputBox("Enter the Bot Linear Velocity in centimeters per second  ", "Velocity", Str(sngBotLinearVelocity))
        If sngBotLinearVelocityStr <> "" And IsNumeric(sngBotLinearVelocityStr) Then
            sngBotLinearVelocity = Convert.ToSingle(sngBotLinearVelocityStr)
        End If

        subBotSpeedCalculations()

        boolSettingsChanged = True

        ' Only the floored whole number is sent. For example, 30.9 is sent as "set linear velocity
        ' 30". The command goes out even if the prompt was cancelled, which resends the current
        ' value.
        ftnSendCommand("set linear velocity " & Int(sngBotLinearVelocity).ToString)

        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuAngularVelocity ****************************************************
#Region "MenuAngularVelocity"
    ''' <summary>
    ''' Prompts for angular velocity in degrees per second, then follows the same order as linear
    ''' velocity: store, recompute, flag, send.
    ''' </summary>
    Private Sub mnuAngularVelocity_Click(sender As Object, e As System.EventArgs) Handles mnuAngularVelocity.Click
        Dim sngBotAngularVelocityStr As String

        On Error Resume Next

        sngBotAngularVelocityStr = InputBox("Enter the Bot Angular Velocity in degrees per second  ", "AngularVelocity", Str(sngBotAngularVelocity))
        If sngBotAngularVelocityStr <> "" And IsNumeric(sngBotAngularVelocityStr) Then
            sngBotAngularVelocity = Convert.ToSingle(sngBotAngularVelocityStr)
        End If

        subBotSpeedCalculations()

        boolSettingsChanged = True

        ' The command text is sent exactly as built here, with the floored value. For example,
        ' 45.6 becomes 45.
        ftnSendCommand("set angular velocity  " & Int(sngBotAngularVelocity).ToString)

        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuAngularAcceleration ****************************************************
#Region "MenuAngularAcceleration"
    ''' <summary>
    ''' Prompts for angular acceleration. Like linear acceleration, a zero or negative entry is
    ''' forced to 1 before the speed values are recomputed.
    ''' </summary>
    Private Sub mnuAngularAcceleration_Click(sender As Object, e As System.EventArgs) Handles mnuAngularAcceleration.Click

        Dim sngBotAngularAccelerationStr As String

        On Error Resume Next

        sngBotAngularAccelerationStr = InputBox("Enter the Bot Angular Acceleration in degrees per second per second ", "AngularAcceleration", Str(sngBotAngularAcceleration))
        If sngBotAngularAccelerationStr <> "" And IsNumeric(sngBotAngularAccelerationStr) Then
            sngBotAngularAcceleration = Convert.ToSingle(sngBotAngularAccelerationStr)
            If sngBotAngularAcceleration <= 0 Then sngBotAngularAcceleration = 1  ' Set a minimum to avoid divide by zero errors
        End If

        subBotSpeedCalculations()

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' Movement Accuracy ****************************************************
#Region "MovementAccuracy"
    ''' <summary>
    ''' Prompts for a movement accuracy coefficient, where 1 means exact movement and values near 0
    ''' mean poor movement.
    ''' </summary>
    Private Sub mnuMovementAccuracy_Click(sender As Object, e As System.EventArgs) Handles mnuMovementAccuracy.Click
        Dim BotMovementAccuracyStr As String

        On Error Resume Next

        ' The prompt is built as several lines joined with vbCrLf, so the valid range and its
        ' meaning show inside the dialog.
        BotMovementAccuracyStr = InputBox("Enter the Bot Movement Accuracy Coefficient" + vbCrLf +
                                          "        Range = (0 - 1) where:" + vbCrLf +
                                          " '1' = the Bot moves exactly as commanded" + vbCrLf +
                                          " '0' = the Bot moves wildly inaccurately", "MovementAccuracy", Str(sngBotMovementAccuracy))
        If BotMovementAccuracyStr <> "" And IsNumeric(BotMovementAccuracyStr) Then
            sngBotMovementAccuracy = Convert.ToSingle(BotMovementAccuracyStr)
        End If

        ' Set lower and upper constraints on the Movement Accuracy
        If sngBotMovementAccuracy < 0.01 Then sngBotMovementAccuracy = 0.01
        ' The clamp runs even on Cancel, so any stored value is forced into 0.01 to 1. For
        ' example, 1.5 becomes 1, and 0 or -3 becomes 0.01.
        If sngBotMovementAccuracy > 1 Then sngBotMovementAccuracy = 1

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuCompass ****************************************************
#Region "MenuCompass"
    ''' <summary>
    ''' Shows the compass window. No error handler is set here.
    ''' </summary>
    Private Sub mnuCompass_Click(sender As Object, e As System.EventArgs) Handles mnuCompass.Click
        frmCompass.Visible = True
    End Sub
#End Region

    ' MenuViewDebug ****************************************************
#Region "MenuViewDebug"
    ''' <summary>
    ''' Always sets boolViewDebug to True rather than toggling it, so this item can only show the
    ''' debug window.
    ''' </summary>
    Private Sub mnuViewDebug_Click(sender As Object, e As System.EventArgs) Handles mnuViewDebug.Click

        On Error Resume Next

        boolViewDebug = True
        frmDebug.Visible = boolViewDebug

        frmDebug.Focus()
    End Sub
#End Region

    ' MenuToolsOptions ****************************************************
#Region "MenuToolsOptions"
    Private Sub mnuToolsOptions_Click(sender As Object, e As System.EventArgs)   ' No menuToolsOptions  EXISTS

        On Error Resume Next

    End Sub
#End Region

    ' MenuEnableLocalRCC ****************************************************
#Region "MenuEnableLocalRCC"
    ''' <summary>
    ''' Toggles the local RCC setting. frmLandMarkEdit.picLmLoad is called after the flag is
    ''' assigned, so it runs with the new value.
    ''' </summary>
    Private Sub mnuEnableLocalRCC_Click(sender As Object, e As System.EventArgs) Handles mnuEnableLocalRCC.Click

        On Error Resume Next

        mnuEnableLocalRCC.Checked = Not (mnuEnableLocalRCC.Checked)
        boolEnableLocalRCC = mnuEnableLocalRCC.Checked
        frmLandMarkEdit.picLmLoad()
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuEnableLocalRR ****************************************************
#Region "MenuEnableLocalRR"
    ''' <summary>
    ''' Same pattern as the local RCC handler for the local RR setting. It also closes the Tools
    ''' drop-down before redrawing.
    ''' </summary>
    Private Sub mnuEnableLocalRR_Click(sender As Object, e As System.EventArgs) Handles mnuEnableLocalRR.Click

        On Error Resume Next

        mnuEnableLocalRR.Checked = Not (mnuEnableLocalRR.Checked)
        boolEnableLocalRR = mnuEnableLocalRR.Checked
        frmLandMarkEdit.picLmLoad()
        boolSettingsChanged = True
        mnuTools.HideDropDown()
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuEnableBotRCC ****************************************************
#Region "MenuEnableBotRCC"
    ''' <summary>
    ''' Toggles the bot-side RCC setting. Only the flag changes.
    ''' </summary>
    Private Sub mnuEnableBotRCC_Click(sender As Object, e As System.EventArgs) Handles mnuEnableBotRCC.Click

        On Error Resume Next

        mnuEnableBotRCC.Checked = Not (mnuEnableBotRCC.Checked)
        boolEnableBotRCC = mnuEnableBotRCC.Checked
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuEnableGotAGlyph ****************************************************
#Region "MenuEnableGotAGlyph"
    ''' <summary>
    ''' Toggles GotAGlyph use. When it is enabled and no process of that name is running, the
    ''' program is started from the GotAGlyph folder under the current directory.
    ''' </summary>
    Private Sub mnuEnableGotAGlyph_Click(sender As Object, e As System.EventArgs) Handles mnuEnableGotAGlyph.Click

        On Error Resume Next

        mnuEnableGotAGlyph.Checked = Not (mnuEnableGotAGlyph.Checked)
        boolEnableGotAGlyph = mnuEnableGotAGlyph.Checked
        boolSettingsChanged = True

        ' ProcessesRunning returns 0 on any error, so a failed process lookup also leads to a
        ' launch attempt.
        If boolEnableGotAGlyph And ProcessesRunning("GotAGlyph") = 0 Then
            Process.Start(System.Environment.CurrentDirectory & "\GotAGlyph\GotAGlyph.exe", "")
        End If
        ' The "glyph" command is sent on every click, enabled or not, and waits for ">" with 500
        ' passed as the last argument.
        ftnGotAGlyph_Communicate("glyph", ">", 500)
        subRedraw(tbpBotPose)
    End Sub

#End Region

    ' MenuEnableAVM ****************************************************
#Region "MenuEnableAVM"
    ''' <summary>
    ''' Toggles the AVM setting. Only the flag changes and the display is redrawn.
    ''' </summary>
    Private Sub mnuEnableAVM_Click(sender As Object, e As System.EventArgs) Handles mnuEnableAVM.Click

        On Error Resume Next

        mnuEnableAVM.Checked = Not (mnuEnableAVM.Checked)
        boolEnableAVM = mnuEnableAVM.Checked
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuRangeCalibration ****************************************************
#Region "MenuRangeCalibration"
    ''' <summary>
    ''' Shows the AVM range correction window and gives it focus.
    ''' </summary>
    Private Sub mnuRangeCalibration_Click(sender As Object, e As System.EventArgs) Handles mnuRangeCalibration.Click
        ' Display frmAvmRangeCorrection
        On Error Resume Next

        frmAvmRangeCorrection.Visible = True
        frmAvmRangeCorrection.Focus()
    End Sub
#End Region

    ' ProcessesRunning ****************************************************
#Region "ProcessesRunning"
    'Function is called with ProcessesRunning("ProcessNameWithoutExeAttached")
    Public Function ProcessesRunning(ProcessName As String) As Integer
        ' Counts running processes with the given name, without the .exe extension. The upper
        ' bound plus one is the array length. No match gives an upper bound of -1 and so 0, and
        ' two matches give 1 + 1 = 2. Any exception also returns 0.
        Try
            ProcessesRunning = Process.GetProcessesByName(ProcessName).GetUpperBound(0) + 1
        Catch
            ProcessesRunning = 0
        End Try
    End Function
#End Region

    ' MenuYRotation ****************************************************
#Region "MenuYRotation"
    ''' <summary>
    ''' Toggles the Y rotation setting. Only the flag changes.
    ''' </summary>
    Private Sub mnuEnableYRotation_Click(sender As Object, e As System.EventArgs) Handles mnuEnableYRotation.Click

        On Error Resume Next

        mnuEnableYRotation.Checked = Not (mnuEnableYRotation.Checked)
        boolEnableYRotation = mnuEnableYRotation.Checked

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuSimulatedMovement ****************************************************
#Region "MenuSimulatedMovement"
    ''' <summary>
    ''' Here the Boolean field is flipped and the check mark is set from it. Other handlers do the
    ''' reverse, so in this one the field decides the new state.
    ''' </summary>
    Private Sub mnuSimulatedMovement_Click(sender As Object, e As System.EventArgs) Handles mnuSimulatedMovement.Click
        On Error Resume Next
        If Not boolSimulatedMovement Then
            boolSimulatedMovement = True
            mnuSimulatedMovement.Checked = True
        Else
            boolSimulatedMovement = False
            mnuSimulatedMovement.Checked = False
        End If
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuLocalize ****************************************************
#Region "MenuLocalize"
    ''' <summary>
    ''' Starts one localization from the current pose. boolStop is cleared first so that an earlier
    ''' stop request does not end it immediately.
    ''' </summary>
    Private Sub mnuLocalize_Click(sender As Object, e As System.EventArgs) Handles mnuLocalize.Click

        On Error Resume Next
        boolStop = False
        ' The target pose is set to the current pose and the range readings are marked stale
        ' before ftnLocalize_Top runs. Its returned pose then replaces tbpBotPose.
        tbpTargetPoseGlobal = tbpBotPose
        boolRangeReadingsAreFresh = False
        frmDebug.subWriteLogs(Color.Green, ftnElapsedTime() & "                  Starting Localization ")
        tbpBotPose = ftnLocalize_Top(tbpBotPose)
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region
    ' MenuSLAM ****************************************************
#Region "MenuSLAM"

    ''' <summary>
    ''' Starts SLAM by setting boolSlam, showing frmSlam and calling that form's map-open handler
    ''' with this click's sender and arguments. There is no On Error Resume Next here, so exceptions
    ''' from those calls propagate.
    ''' </summary>
    Private Sub mnuSLAM_Click(sender As Object, e As System.EventArgs) Handles mnuSLAM.Click
        boolStop = False
        boolSlam = True
        frmSlam.Visible = True
        frmSlam.mnuOpenMapSLAMMap_Click(sender, e)
        subRedraw(tbpBotPose)
    End Sub
#End Region

    ' MenuDock ****************************************************
#Region "MenuDock"
    ''' <summary>
    ''' Toggles docking. frmDock.subDock is called only when the item becomes checked; unchecking
    ''' just clears boolDock.
    ''' </summary>
    Private Sub mnuDock_Click(sender As Object, e As System.EventArgs) Handles mnuDock.Click
        On Error Resume Next

        mnuDock.Checked = Not (mnuDock.Checked)
        boolDock = mnuDock.Checked

        If boolDock Then
            boolStop = False
            ' The Tools drop-down is closed before docking starts, so the menu is not left open
            ' over the form while subDock runs.
            mnuTools.HideDropDown()
            frmDock.subDock()
        End If
    End Sub
#End Region

    ' MenuDockConfigure ****************************************************
#Region "MenuDockConfigure"
    ''' <summary>
    ''' Shows the dock configuration window, gives it focus and redraws the main display.
    ''' </summary>
    Private Sub mnuDockConfigure_Click(sender As Object, e As System.EventArgs) Handles mnuDockConfigure.Click

        ' Display frmDock
        On Error Resume Next

        frmDock.Visible = True
        frmDock.Focus()

        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' RecognitionTimeToolStripMenuItem ****************************************************
#Region "RecognitionTimeToolStripMenuItem"
    ''' <summary>
    ''' Wired to MouseUp, not Click, so the prompt opens when the mouse button is released over the
    ''' item. It asks for the localization time in seconds.
    ''' </summary>
    Private Sub RecognitionTimeToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles mnuRecognitionTime.MouseUp
        Dim strNewVariable As String

        On Error Resume Next

        strNewVariable = InputBox("Enter the time (in seconds) the robot will look for Land Marks (Longer gives better accuracy) ", "Localization Time", Str(sngLocalizationTime))
        If strNewVariable <> "" And IsNumeric(strNewVariable) Then
            sngLocalizationTime = Convert.ToSingle(strNewVariable)
        End If

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuLocalVideoDelay ****************************************************
#Region "MenuLocalVideoDelay"
    ''' <summary>
    ''' Prompts for the video delay in milliseconds and stores it in sngStartOfMoveDelay, which the
    ''' Configure menu shows as Local Video Delay.
    ''' </summary>
    Private Sub mnuLocalVideoDelay_Click(sender As Object, e As System.EventArgs) Handles mnuLocalVideoDelay.Click
        Dim strNewVariable As String

        On Error Resume Next

        strNewVariable = InputBox("Enter the time (in milliseconds) the robot video is delayed before reaching the image recognizer ", " Video Delay", Str(sngStartOfMoveDelay))
        If strNewVariable <> "" And IsNumeric(strNewVariable) Then
            sngStartOfMoveDelay = Convert.ToSingle(strNewVariable)
        End If

        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
#End Region

    ' MenuAllowRoboRealmToControlBot ****************************************************
#Region "MenuAllowRoboRealmToControlBot"
    ''' <summary>
    ''' Toggles whether RoboRealm may control the bot. The display is redrawn first, and
    ''' AllowRRToControlBot is called only when the setting becomes enabled.
    ''' </summary>
    Private Sub mnuAllowRoboRealmToControlBot_Click(sender As Object, e As System.EventArgs) Handles mnuAllowRoboRealmToControlBot.Click

        On Error Resume Next

        mnuAllowRoboRealmToControlBot.Checked = Not (mnuAllowRoboRealmToControlBot.Checked)
        boolAllowRoboRealmToControlBot = mnuAllowRoboRealmToControlBot.Checked
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
        If boolAllowRoboRealmToControlBot Then AllowRRToControlBot()
    End Sub
#End Region

    ' MenuMute*****
#Region "MenuMute"
    ''' <summary>
    ''' The field is flipped and the check mark follows it. Each branch sends "clear" before the
    ''' speak command, so queued output is cleared before speech is turned on or off.
    ''' </summary>
    Private Sub mnuMute_Click(sender As Object, e As System.EventArgs) Handles mnuMute.Click

        On Error Resume Next

        boolMute = Not (boolMute)
        mnuMute.Checked = boolMute
        If boolMute Then
            ftnSendCommand("clear")
            ftnSendCommand("speak off")
        Else
            ftnSendCommand("clear")
            ftnSendCommand("speak on")
        End If
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub
#End Region
End Class
End Namespace
