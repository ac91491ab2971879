' This partial form handles the main window's clicks, a key release that ends manual driving, and
' a periodic watchdog. Clicks on the bot and destination pictures switch placement modes that
' exclude each other. A double-click on the stop picture halts the robot and clears the docking,
' driving and localization flags. The watchdog runs only while the robot is idle and turns its
' timer off while it checks. It polls both batteries, may start docking on a separate thread and
' updates the scanner label, then turns the timer back on at a 60-second interval.
Imports System.Threading
Imports System.Windows.Forms
Imports System.IO.Ports


Namespace TorreRio
Partial Public Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

#Region " Global Declarations "


#End Region

    'Required by the Windows Form Designer

    Private Sub Form_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        'MUST MAKE THE FORM'S KEY PREVIEW PROPERTY = TRUE OR THIS DOES NOT WORK.

        Try

            ' Acts only while manual control is on and boolHeroSelected is False; other key
            ' releases are ignored.
            If boolManualControl = True And boolHeroSelected = False Then

                If boolManualControl = True And (boolBotConnected = True Or tmiMoveInfo.tomTypeOfMove = TypeOfMove.CURVE Or tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN Or tmiMoveInfo.tomTypeOfMove = TypeOfMove.FWD) Then
                    ' A stop is sent when the bot is connected or the current move is a curve,
                    ' turn or forward move, and the pose that ftnBotStop returns replaces
                    ' tbpBotPose.
                    tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                End If

                ' Manual control is cleared after the 500 ms wait whether or not a stop was sent.
                Call subWait_ms(500)
                boolManualControl = False

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in Form_KeyUp :  " & ex.ToString)
        End Try

    End Sub

    Private Sub picBot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBot.Click
        ' Turning bot placement on turns destination placement off, so at most one placement mode
        ' is on after a click; turning it off leaves the destination flag as it was.
        boolPlaceBot = Not (boolPlaceBot)
        If boolPlaceBot = True Then boolPlaceDestination = False

    End Sub

    Private Sub picDestination_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picDestination.Click
        Try
            boolPlaceDestination = Not (boolPlaceDestination)

            If boolPlaceDestination = True Then boolPlaceBot = False

            ' Turning destination placement on also clears boolStop, which ends stop mode without
            ' another double-click on the stop picture.
            If boolPlaceDestination = True Then boolStop = False

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in picDestination_Click :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Bound to DoubleClick, not Click; each double-click flips stop mode, and the border style
    ''' shows which state is current.
    ''' </summary>
    Private Sub picStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picStop.DoubleClick
        Try
            boolStop = Not (boolStop)

            If boolStop = True Then
                picStop.BorderStyle = BorderStyle.Fixed3D
                ' The robot is stopped first, and the pose from ftnBotStop replaces tbpBotPose
                ' before the docking, destination and localization flags are cleared.
                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                boolStop = True
                boolDock = False
                boolDrivingToDestination = False
                boolLocalizationInProgress = False
                strStatusDriving = "STOP mode"
                frmDebug.subWriteLogs(Now & "    >>>>  STOP button was pushed  >>> ")
                subSpeak("play phrase 'By your command.'")

            Else
                picStop.BorderStyle = BorderStyle.None
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in picStop_Click :  " & ex.ToString)
        End Try

    End Sub

    Private Sub StatusDriving_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StatusDriving.Click

        Try
            ' The return value of the battery command is not used here.
            ftnSendCommand("battery")

            ' The bumper reply goes through Val and then CByte: code 4 draws the switch at 0
            ' degrees, 6 at -45, 5 at 45 and 3 at 180, and any other code draws nothing. For
            ' example, a reply of "6" gives 6 and a drawing at -45. A value outside 0 to 255 makes
            ' CByte throw, and the exception is logged.
            Select Case CByte(Val(ftnSendCommand("bumper")))
                Case Is = 4
                    subDrawBumperSwitch(tbpBotPose, 0)

                Case Is = 6
                    subDrawBumperSwitch(tbpBotPose, -45)

                Case Is = 5
                    subDrawBumperSwitch(tbpBotPose, 45)

                Case Is = 3
                    subDrawBumperSwitch(tbpBotPose, 180)

            End Select

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in StatusDriving_Click :  " & ex.ToString)
        End Try

    End Sub

    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click
        ' The PDF is named by a relative path, so it is looked up in the current working
        ' directory.
        Process.Start("TorreRio User Manual.pdf")

    End Sub

    Private Sub HelpToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripButton.Click
        ' Max and min both start at 0, so the logged max is never below 0 and the logged min is
        ' never above 0.
        Dim sngMaxGauss As Single = 0
        Dim sngMinGauss As Single = 0
        Dim sngGauss As Single
        Dim L As Integer

        ' Forces computer to display user manual.  Does NOT checking to see if manual is already open.  That needs to be added...
        Dim KeyEventNumber As Integer

        ' &HA1 is the Windows virtual-key code for the right Shift key; a nonzero state runs a
        ' timing test of one million ftnGenerateGaussian calls instead of opening the manual.
        KeyEventNumber = NativeMethods.GetAsyncKeyState(&HA1)   'SHIFT key is pressed 

        If KeyEventNumber <> 0 Then

            ' The timing run overwrites tmiMoveInfo.timeMoveCommandSent with Now before the loop.
            tmiMoveInfo.timeMoveCommandSent = Now

            For L = 1 To 1000000

                sngGauss = ftnGenerateGaussian

                If sngGauss > sngMaxGauss Then sngMaxGauss = sngGauss

                If sngGauss < sngMinGauss Then sngMinGauss = sngGauss

            Next

            ' Dividing the elapsed value by the loop count of 1,000,000 logs a per-call average.
            frmDebug.subWriteLogs(" ftnGenerateGaussian Time = " & ftnElapsedTimeS() / 1000000)
            frmDebug.subWriteLogs(" ftnGenerateGaussian max = " & sngMaxGauss)
            frmDebug.subWriteLogs(" ftnGenerateGaussian min = " & sngMinGauss)

        Else
            KeyEventNumber = NativeMethods.GetAsyncKeyState(&HA0)   'LEFT SHIFT 
            If KeyEventNumber <> 0 Then

            Else
                KeyEventNumber = NativeMethods.GetAsyncKeyState(&HA1)   'Right SHIFT 
                If KeyEventNumber <> 0 Then

                Else
                    ' The manual opens only when neither Shift key reads as pressed; a left Shift
                    ' press does nothing at all.
                    System.Diagnostics.Process.Start("TorreRio User Manual.pdf")
                End If
            End If

        End If


    End Sub

    Private Sub timerWatchDog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerWatchDog.Tick
        Dim sngNewVoltage As Single

        Try

            ' The check is skipped while the bot moves, localization runs, shutdown is flagged or
            ' docking is active; the timer stays on, so it tries again at the current interval.
            If tmiMoveInfo.boolBotIsMoving = False And boolLocalizationInProgress = False And boolShutDown = False And boolDock = False Then

                ' The timer is off while the check runs so ticks do not pile up; both the normal
                ' end and the exception handler turn it back on.
                timerWatchDog.Enabled = False

                'Check for API time-out

                ' -- to check for API1 server time out. 
                subCheckForAPITimeout1()

                subCheckForAPITimeout2()


                ' sngNewVoltage holds the laptop battery percent and is compared with
                ' intDockTriggerPC below.
                sngNewVoltage = ftnLaptopBatteryPercent()

                ftnSendCommand("battery")


                ' On successive checks this alternates between two Hero display commands by
                ' flipping boolHeroDisplay1; each call waits for ">" and passes 1000.
                If boolHeroSelected = True And boolHeroDisplay1 = True And tmiMoveInfo.boolBotIsMoving = False Then
                    ftnHero_Communicate("GD08374F051D88", ">", 1000)
                    boolHeroDisplay1 = False
                ElseIf boolHeroSelected = True And tmiMoveInfo.boolBotIsMoving = False Then
                    ftnHero_Communicate("GD085E1D707D88", ">", 1000)
                    boolHeroDisplay1 = True
                End If

                ' An unknown voltage label sets the bot voltage exactly to the trigger, which is
                ' not below it, so an unknown reading by itself cannot start docking.
                If strStatusBotVoltage = "   ??   " Or InStr(strStatusBotVoltage, "--") Then sngBotBatteryVoltage = sngDockTriggerBot

                ' Leaving dock mode needs the bot voltage more than 5% above its trigger and the
                ' laptop either more than 10% above its trigger or charging; with a trigger of
                ' 12.0, the bot must read above 12.6.
                If boolDock = True And (sngBotBatteryVoltage > sngDockTriggerBot * 1.05 And (sngNewVoltage > (intDockTriggerPC * 1.1) Or ftnLaptopCharging())) Then
                    boolDock = False
                ElseIf boolDock = False And (sngBotBatteryVoltage < sngDockTriggerBot Or (sngNewVoltage < intDockTriggerPC And Not (ftnLaptopCharging()))) AndAlso tmiMoveInfo.boolBotIsMoving = False AndAlso (sngBotBatteryVoltage < sngDockTriggerBot Or sngNewVoltage < intDockTriggerPC) AndAlso Not (ftnLaptopCharging()) AndAlso boolSimulatedMovement = False Then

                    ' This mess is the sequence of if commands executed to get to this point: IF boolDock =False AND (sngBotBatteryVoltage < sngDockTriggerBot OR sngNewVoltage < intDockTriggerPC) 

                    Call subWait_ms(1000)
                    ' The low reading must still hold after each one-second re-poll, with the bot
                    ' connected and idle, so one low sample does not start docking.
                    ftnSendCommand("battery")
                    If strStatusBotVoltage = "   ??   " Then sngBotBatteryVoltage = sngDockTriggerBot

                    If boolBotConnected = True And tmiMoveInfo.boolBotIsMoving = False And (sngBotBatteryVoltage < sngDockTriggerBot Or sngNewVoltage < intDockTriggerPC) Then

                        Call subWait_ms(1000)
                        ftnSendCommand("battery")
                        If strStatusBotVoltage = "   ??   " Then sngBotBatteryVoltage = sngDockTriggerBot
                        If boolDock = False And (sngBotBatteryVoltage < sngDockTriggerBot Or sngNewVoltage < intDockTriggerPC) Then
                            mnuDock.Checked = True
                            boolStop = False
                            boolPause = False
                            frmDebug.subWriteLogs(" timerWatchDog_Tick:  Low Voltage. " & sngBotBatteryVoltage & ", " & sngNewVoltage)
                            ' Docking runs on its own thread and is not joined, so this tick goes
                            ' on, turns the timer back on and returns while docking continues.
                            Dim dockingThread As New System.Threading.Thread(AddressOf frmDock.subDock)
                            dockingThread.Start()

                        End If

                    End If

                End If


                ' While the ER1 menu item is checked and no bot is connected, each check tries the
                ' communications setup again.
                If mnuER1.Checked = True And boolBotConnected = False Then ftnER1_ComsConfig()

                If boolURGConnected = True Then
                    ' The URG flag is dropped when its port name is missing from the system's
                    ' serial ports. The label is then left unchanged for that tick, and on the
                    ' next tick it falls to the Kinect, Hero or "No Scanner" branches.
                    If Not My.Computer.Ports.SerialPortNames.Contains(comURG.PortName) Then boolURGConnected = False

                    If boolURGConnected = True Then

                        classScanner.subUpdateScannerStatusLabel("URG Connected,  " & comURG.PortName.ToString, Color.Black)

                    End If

                ElseIf boolKinectConnected = True Then
                    classScanner.subUpdateScannerStatusLabel("Kinect Connected", Color.Black)
                ElseIf boolHeroSelected = True Then
                    classScanner.subUpdateScannerStatusLabel("Hero Selected", Color.Black)
                Else
                    classScanner.subUpdateScannerStatusLabel("No Scanner", Color.Red)

                End If

                ' After the first full check the interval is set to 60000 ms, so later checks run
                ' once a minute.
                timerWatchDog.Interval = 60000
                ' Docked means ftnMapLocationsEqual matches the pose location to tmcDock and no
                ' destination drive is active; the laser is then turned off only if SLAM,
                ' continuous scanning, localization, guard mode and movement are all off.
                boolDocked = ftnMapLocationsEqual(tbpBotPose.Location, tmcDock) And boolDrivingToDestination = False
                If boolDocked = True And boolSlam = False And classScanner.chkContinuous.Checked = False And boolLocalizationInProgress = False And boolGuardMode = False And tmiMoveInfo.boolBotIsMoving = False Then subUrgLaserOff()

                ' Garbage collection is forced only when no localization, destination drive or
                ' SLAM is running.
                If boolLocalizationInProgress = False And boolDrivingToDestination = False And boolSlam = False Then GC.Collect()
                timerWatchDog.Enabled = True

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in timerWatchDog_Tick: :  " & ex.ToString)
            ' Turning the timer back on here keeps an exception from leaving the watchdog stopped.
            timerWatchDog.Enabled = True
        End Try

    End Sub

    Private Sub mnuLandmarkSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLandmarkSetup.Click
        ' With On Error Resume Next, a failing load step goes on to Focus without any log entry.
        On Error Resume Next

        frmLandmarkConfiguration.frmVideoConfigure_Load()
        frmLandmarkConfiguration.Focus()

    End Sub

    Private Sub mnuGuardMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGuardMode.Click
        boolGuardMode = Not (boolGuardMode)
        ' Switching guard mode resets classGetScanVectors.timeOfDetection to Now, whether guard
        ' mode is being turned on or off.
        classGetScanVectors.timeOfDetection = Now
        mnuGuardMode.Checked = boolGuardMode
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                ' The map bitmap is disposed only when the component container exists. It is
                ' then gone, so a window made after this one (a default instance reached during
                ' shutdown) draws no map, and a second Dispose finds nothing to free.
                bmpMap?.Dispose()
                bmpMap = Nothing
            End If
        Finally
            ' Placing this in Finally means the base form is disposed even if freeing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
