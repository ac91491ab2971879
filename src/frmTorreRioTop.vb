' Runs the main window's startup and its periodic redraw. On Load, the form warns about a large
' log file, builds the trig tables, loads the settings and the map, and starts the worker threads.
' On Shown, it halts the robot and configures the selected robot type and its sensors. It then
' sets up localization particles and driving control, and starts video, speech and the arm. After
' startup, each timerGUI tick redraws the map and its overlays from shared module state such as
' tbpBotPose, boolMapLocked and boolShutDown. The timer stays off during the tick so that ticks
' never overlap.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Math
Imports TorreRio.modPublicDeclarations
Imports System.Speech.Synthesis
Imports System.ComponentModel

Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' subGuiUpdate draws the destination marker only while both this flag and boolPlaceDestination
    ''' are True.
    ''' </summary>
    Dim boolMouseDown As Boolean = False
    Dim boolSettingsChangedTemp As Boolean = False
    Dim boolPlaceBot As Boolean = False
    Dim boolPlaceDestination As Boolean = False
    ''' <summary>
    ''' Holds the pose from the previous GUI tick. subGuiUpdate passes its location to subDrawBot
    ''' along with the current pose, then replaces it.
    ''' </summary>
    Dim tbpPreviousPose As typeBotPose
    Dim boolPathDisplayed As Boolean = False
    Dim timeShowGreenVectors As DateTime = Now
    Dim boolPlacementActive As Boolean = False
    Dim tmcMouseDown As typeMapCoordinate
    Dim boolMap_MouseMoveBusy As Boolean = False
    Dim boolAlreadyClosed As Boolean = False
    Public boolArmTest As Boolean = False
    Public boolArmTest2 As Boolean = False
    Dim boolManualControl As Boolean = False
    Dim boolHeroDisplay1 As Boolean = False

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuBotPose As ToolStripMenuItem
    Friend WithEvents mnuOptions As ToolStripMenuItem
    Friend WithEvents mnuSimulatedMovement As ToolStripMenuItem
    Friend WithEvents mnuMute As ToolStripMenuItem
    Friend WithEvents mnuLogFileEnable As ToolStripMenuItem
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents pgbProgressBar1 As ProgressBar
    Friend WithEvents mnuLandmarkSetup As ToolStripMenuItem
    Friend WithEvents mnuEnableBumperSwitches As ToolStripMenuItem
    Friend WithEvents mnuBotConfigure As ToolStripMenuItem
    Friend WithEvents mnuBotSelect As ToolStripMenuItem
    Friend WithEvents mnuER1 As ToolStripMenuItem
    Friend WithEvents mnuHero As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuBotDiameter As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents mnuBotAcceleration As ToolStripMenuItem
    Friend WithEvents mnuVelocity As ToolStripMenuItem
    Friend WithEvents mnuAngularVelocity As ToolStripMenuItem
    Friend WithEvents mnuAngularAcceleration As ToolStripMenuItem
    Friend WithEvents mnuDistanceCompensation As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As ToolStripSeparator
    Friend WithEvents mnuPowerMoving As ToolStripMenuItem
    Friend WithEvents mnuPowerStopped As ToolStripMenuItem
    Friend WithEvents mnuWheelSeparation As ToolStripMenuItem
    Friend WithEvents mnuSteeringBiasCorrection As ToolStripMenuItem
    Friend WithEvents updnOrientation As NumericUpDown
    Friend WithEvents timerGUI As System.Windows.Forms.Timer
    Friend WithEvents mnuFaceRecognition As ToolStripMenuItem
    Friend WithEvents mnuArmControl As ToolStripMenuItem
    Friend WithEvents mnuVideo As ToolStripMenuItem
    Friend WithEvents mnuBotComPort As ToolStripMenuItem
    Friend WithEvents mnuApiPassword As ToolStripMenuItem
    Friend WithEvents mnuGuardMode As ToolStripMenuItem
    Friend WithEvents mnuGBot As ToolStripMenuItem

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs before the Shown handler, so subInitialize starts with the settings and map already
    ''' loaded and the threads already started. Any exception is logged and swallowed, and the form
    ''' opens with whatever steps had completed.
    ''' </summary>
    Private Sub subTorreRioLoad(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ' Nothing is loaded once the shared shutdown flag is set.
            If boolShutDown Then Exit Sub

            frmDebug.subWriteLogs("subTorreRioLoad: START")
            Thread.CurrentThread.Name = "threadTorreRioTop"

            Dim infoReader As System.IO.FileInfo
            infoReader = My.Computer.FileSystem.GetFileInfo("TorreRio_Log.txt")
            ' GetFileInfo succeeds for a missing file, but reading Length on one throws, so Dir is
            ' used first to confirm the file exists. Going over 10,000,000 bytes only logs a
            ' warning; nothing is truncated.
            If Dir("TorreRio_Log.txt") <> "" Then
                If infoReader.Length > 10000000 Then
                    frmDebug.subWriteLogs(" TorreRio_Log.txt is growing excessively large.  Please start a new log file")
                End If
            End If

            ' The trig tables are built before anything that uses them.
            subGenerateTrigTable()

            ' The settings are loaded before face recognition is forced off, so a saved True is
            ' overridden on every start.
            LoadSettings("TorreRio_Settings.xml")

            ' make sure   face recognition is disabled
            boolEnableFaceRecognition = False

            subOpenMap("TorreRio_Map.bmp")

            Me.Text = "TORRERIO       (Version " & My.Application.Info.Version.ToString(3) & ")"
            StatusDriving.ForeColor = Color.Black

            subStartThreads()


        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subTorreRioLoad :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after Load and the first display. boolStop is True throughout, so no move can start
    ''' while the hardware and localization are being set up. It is cleared only briefly while the
    ''' arm loads.
    ''' </summary>
    Sub subInitialize() Handles Me.Shown
        Try
            If boolShutDown Then Exit Sub

            frmDebug.subWriteLogs("subInitialize: START")
            boolStop = True
            ' A HALT with the same start and goal pose records the robot as stationary at its
            ' current pose.
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, sngBotLinearVelocityPlanned)

            frmDebug.subWriteLogs(vbCrLf & Now & " ************************ TORRERIO       (Version " & My.Application.Info.Version.ToString(3) & ")  ********************************" & vbCrLf)
            ' initialize camera rez because you cannot get to the configure section before verifying that it is initialized
            If ticCameraResolution.X = 0 Then
                ticCameraResolution.X = 640
                ticCameraResolution.Y = 480
            End If

            AboutBox1.LabelVer.Text = "Version " & My.Application.Info.Version.ToString

            subConfigureMenu()

            tmiMoveInfo.timeMoveCommandSent = Now

            ' A Hero gets only its own configuration. An ER1 or GBot tries the Kinect first and
            ' falls back to the URG laser only if no Kinect connected. With none of these checked,
            ' no sensor is initialized.
            If boolHeroSelected Then
                subHeroConfigure()
            Else

                If mnuER1.Checked Or mnuGBot.Checked Then
                    ' The GBot is configured as its menu item does; subER1Configure would make it
                    ' an ER1.
                    If mnuGBot.Checked Then ftnGBot_Config() Else subER1Configure()
                    ftnKinectInitializeTop()

                    If boolKinectConnected = False Then
                        ftnURGInitializeTop()
                    End If
                End If
            End If

            ' The order matters: the variables are recalculated, the map is converted to arrays
            ' for the best particle, and then the particles are spread around the current pose.
            subRecalculateVariables()

            subConvertMapToArrays(intBestParticle)

            subInitParticles(tbpBotPose)

            boolSettingsChanged = False
            subEndImageRecognition()

            timerWatchDog.Interval = 60000

            boolDrivingToDestination = False
            subInitializeDrivingControl(tbpBotPose)

            If boolEnableRcc Then
                ' The RCC is started only when no process named er1 is already running.
                If Process.GetProcessesByName("er1").Length = 0 Then ftnStartRcc()
            End If

            strStatusDriving = "Checking Bot Coms "

            ftnBotStop(tbpBotPose, intPowerStopped)
            ftnBotStop(tbpBotPose, intPowerStopped)

            ftnSendCommand("battery")

            ' start video
            If boolEnableVideo Then frmVideo.subVideoStart()

            ' start voice commands
            subSpeechInitialize()

            ' start arm
            If frmArm.boolEnableArm Then
                ' boolStop is set True again right after, whether or not the arm was loaded.
                boolStop = False
                frmArm.subArmLoad(True)
            End If
            boolStop = True


            ' The interval was set to 60000 ms (one minute) earlier, but the watchdog starts only
            ' once the whole setup has run.
            timerWatchDog.Enabled = True
            strStatusDriving = "Waiting for command "
            boolSlam = False

            subDetectBumperSwitchEnable()

            subResizeMap()

            ' The robot counts as docked when its pose location equals the dock coordinate, and in
            ' that case the laser is switched off.
            boolDocked = ftnMapLocationsEqual(tbpBotPose.Location, tmcDock)
            If boolDocked Then subUrgLaserOff()

            subDrawBot(tbpBotPose, tbpBotPose.Location)

            subSpeak("play phraseA 'Ready'")

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subInitialize :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' If bmpMap is Nothing, or localization is running on a non-Hero robot, the tick does nothing
    ''' and the timer stays enabled. Otherwise the timer is disabled for the length of the tick.
    ''' </summary>
    Sub subGuiUpdate() Handles timerGUI.Tick
        ' An exit requested through the API is checked on every tick, even when drawing is
        ' skipped.
        If boolApiShutDown Or boolApiQuit Then subTorreRioExit()

        If (timerGUI.Enabled And bmpMap IsNot Nothing) And (boolLocalizationInProgress = False Or boolHeroSelected) Then
            timerGUI.Enabled = False
            ' The map image is replaced only when no green vectors are shown, no one else holds
            ' boolMapLocked, and the robot is either running SLAM or not driving to a destination.
            If boolShowGreenVectors = False And boolMapLocked = False And (boolSlam Or boolDrivingToDestination = False) Then
                boolMapLocked = True
                ' The PictureBox gets a clone, so bmpMap can keep changing. The old image is
                ' disposed unless it is bmpMap itself.
                Dim imgPrevious As Image = myMap.Image
                myMap.Image = bmpMap.Clone
                If imgPrevious IsNot Nothing AndAlso imgPrevious IsNot bmpMap Then imgPrevious.Dispose()
                boolMapLocked = False
                Refresh()
                ' Under Mono the form's Refresh paints the form only; the map's own repaint would
                ' come after this tick and wipe what is drawn on it below, so it is painted now.
                myMap.Update()
            End If
            subVectorGUI()
            If boolLocalizationInProgress = False Then

                subButtonGui()
                subPathGUI()
                If frmArm.Visible Then
                    Dim x As Integer = CInt(frmArm.updnX.Value)
                    Dim y As Integer = CInt(frmArm.updnY.Value)
                    Dim tmc As typeMapCoordinate = ftnConvertToTMC(x, y)
                    frmArm.updnY.Value = y
                    frmArm.updnX.Value = x
                    subDrawSmallCircle(tmc, Color.HotPink)

                End If

                If frmLandMarkEdit.Visible Then subLmGUI()
                ' The box is left alone while it has focus, so a value the user is typing is not
                ' overwritten.
                If updnOrientation.Focused = False Then updnOrientation.Value = ftnConvertTo360(tbpBotPose.Orientation)
            End If

            subUpdateStatusLine()

            ' The current pose is drawn along with the location from the previous tick, and that
            ' pose is then saved for the next tick.
            subDrawBot(tbpBotPose, tbpPreviousPose.Location)
            tbpPreviousPose = tbpBotPose

            If boolSlam Then subRBPFGUI()
            If boolDock Then subDrawSmallCircle(tmcDock, Color.Purple)

            If boolPlaceDestination And boolMouseDown Then subDrawDestination(tmcDestination)
            ' Not restarted once the program is shutting down: the exit may have run during
            ' this tick.
            timerGUI.Enabled = Not boolShutDown
        End If
    End Sub

End Class
End Namespace
