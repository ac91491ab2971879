Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Microsoft.Kinect
Imports System.Threading
Imports Emgu.CV.UI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
Imports System.Convert

Imports TorreRio.Arm

Namespace TorreRio
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    Public Sub subArmLoad(ByRef boolGetArmAccess As Boolean)
        'This subroutine shows the Arm form and starts the Arm.
        'It is called by the watchdog timer until a connection is achieved.
        ' It initialises the dynamixel interface dll and reads the present servo angles.
        ' subInitializeDynamixels sets up the servos.
        Dim boolHoldsArmAccess As Boolean = False
        Try
            If boolDebugArm Then frmDebug.subWriteLogs(" subArmLoad :  START " & boolArmConnected)

            If InvokeRequired Then
                Dim d As DelegateArmLoad = New DelegateArmLoad(AddressOf subArmLoad)
                Invoke(d, New Object() {boolGetArmAccess})
            Else
                ' Once shutdown or closing has begun, the watchdog cannot bring the form back.
                If boolShutDown Or boolArmAlreadyClosed Then Exit Sub

                If boolGetArmAccess Then subGetArmAccess("subArmLoad") : boolHoldsArmAccess = True
                Visible = True
                strStatusDriving = "Starting Arm "
                boolLocationFocused = False
                updnComPort.Value = intArmComPort

                Dim dxl_return As Integer = UnSafeNativeMethods.dxl_initialize(intArmComPort, 1)
                Call subInitializeDynamixels(False)
                textboxName.Text = taoObjectArray(UpDnObject.Value).strName
                updnX.Value = taoObjectArray(UpDnObject.Value).tmcLocation.X
                updnY.Value = taoObjectArray(UpDnObject.Value).tmcLocation.Y
                updnOrientation.Value = taoObjectArray(UpDnObject.Value).intOrientation
                updnHeight.Value = taoObjectArray(UpDnObject.Value).intObjectHeight
                updnRotation.Value = taoObjectArray(UpDnObject.Value).intRotation
                upDnGripOffset.Value = taoObjectArray(UpDnObject.Value).intGripOffset_mm
                updnGripOffsetY.Value = taoObjectArray(UpDnObject.Value).intGripOffsetY_mm
                upDnCameraY.Value = intCameraY_mm
                UpDnCameraZ.Value = intCameraZ_mm
                ' NumericUpDown.Value throws if the value is outside Minimum and Maximum; the
                ' Catch then ends the load before the timers below are enabled.
                updnShoulderBaseY.Value = CDec(intShoulderBaseY_mm)
                updnShoulderBaseZ.Value = CDec(intShoulderBaseZ_mm)
                upDnCameraTilt.Value = intCameraTiltAngle
                updnShoulderSpringFactor.Value = CDec(sngArmShoulderSpringFactor)
                updnElbowSpringFactor.Value = CDec(sngArmElbowSpringFactor)
                ' The read takes arm access itself only when this sub does not already hold it, so
                ' access is taken once.
                taaArmAngles = ftnGetArmAngles(Not (boolGetArmAccess)) ' READ the present angles of the servos
                If boolGetArmAccess Then subReleaseArmAccess() : boolHoldsArmAccess = False
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles) ' get the temporary joint coordinates corresponding to the present angles

                UpDnObject_ValueChanged() 'reposition object and camera
                subHome(True)
                subHome(True)

                ' The open angle is always 75 degrees below the measured closed angle, e.g. closed
                ' at 140 gives open at 65. The gripper clamp in the mouse wheel handler relies on
                ' open staying below closed.
                If Not boolSimulatedMovement Then sngGripperClosedAngle = ftnFindGripperClosedAngle() : sngGripperOpenAngle = sngGripperClosedAngle - 75 : subHome(True)

                If boolDebugArm Then frmDebug.subWriteLogs(" subArmLoad :  boolArmConnected " & boolArmConnected)

                timerArmWatchDog.Enabled = True
                timerArmUpdate.Enabled = True
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subArmLoad :  " & ex.ToString)
            If boolHoldsArmAccess Then subReleaseArmAccess()
        End Try

    End Sub

    Public Function ftnFindGripperClosedAngle() As Single

        Try
            subGetArmAccess("ftnFindGripperClosedAngle")
            UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023) ' Set the torque limit to maximum
            Call ftnSetGripperAngle(145)
            Call subWait_ForArmToStopMoving(False)
            ' The closed angle is where the gripper actually stopped, read back from ID 7, not the
            ' 145 that was commanded. If anything throws, the function returns 0.
            ftnFindGripperClosedAngle = ftnPositionToDegree(CShort(UnSafeNativeMethods.dxl_read_word(7, constPresentPosition)))
            If boolDebugArm Then frmDebug.subWriteLogs(vbNewLine & ftnElapsedTimeS() & " ===============================   " & "ftnFindGripperClosedAngle " & CStr(ftnFindGripperClosedAngle))
            subReleaseArmAccess()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnFindGripperClosedAngle :  " & ex.ToString)
        End Try

    End Function

    Public Sub subInitializeDynamixels(ByRef boolGetArmAccess As Boolean)
        'Contains the parameters used to set the Arm movement behavious
        'Comp Slope values effect the angle when it is moving because a correction is being applied to keep it on track.
        'The speed in normal operation is set by the GoalEndTime for each movement.
        'Specified servo speed only applies in Jog mode (servos moving at maximum speed) but these  settings need to be initialised elsewise the Dynamixels are critically damped and the Servo times out with overheat  
        'See DYNAMIXEL MX-28 Online > It notes that the following Addresses are in RAM and not saved after power is turned off and therefore these settings MUST be set on every startup. 
        Try
            If boolGetArmAccess Then subGetArmAccess("subInitializeDynamixels")
            Dim dxl_return As Integer = UnSafeNativeMethods.dxl_initialize(intArmComPort, 1)
            ' A return of 0 leaves the arm marked disconnected with fixed default angles, and the
            ' watchdog keeps calling subArmLoad while boolArmConnected is False.
            If dxl_return = 0 Then
                boolArmConnected = False
                taaArmAngles.sngShoulder = 114
                taaArmAngles.sngElbow = 0
                taaArmAngles.sngWrist = 0
                taaArmAngles.sngWristRotate = 0
                taaArmAngles.sngGripperOpening = sngGripperOpenAngle
            ElseIf Not boolShutDown Then 'Do nothing if boolShutDown has been set true = program closing
                boolArmConnected = True
                Dim port As New IO.Ports.SerialPort("COM" & intArmComPort.ToString)
                port.BaudRate = 115200
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, 32, 50)
                ' The temperature limit and the compliance registers are one byte each: a word
                ' written to the CCW slope (29) would also overwrite the goal position's low byte (30).
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constHiTemperature, 55)
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, 5, 0)
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCWComplianceMargin, 2)
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCCWComplianceMargin, 2)
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCWComplianceSlope, 2)
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCCWComplianceSlope, 2)
                ' The torque limit is written before torque is enabled.
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023)
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueEnable, 1)
            End If
            ' Access is released before the read, which takes it again itself when
            ' boolGetArmAccess is True.
            If boolGetArmAccess Then subReleaseArmAccess()
            taaArmAngles = ftnGetArmAngles(boolGetArmAccess) ' READ the present angles of the servos
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles) ' get the temporary joint coordinates corresponding to the present angles
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subInitializeDynamixels :  " & ex.ToString)
        End Try

    End Sub

    Public Sub subArmExit() Handles Me.FormClosing
        'disconnects the communications port mamaged by using dynamixel.dll routines.
        Try
            If InvokeRequired And Not (boolArmAlreadyClosed) Then
                Dim d As DelegateArmExit = New DelegateArmExit(AddressOf subArmExit)
                Invoke(d, New Object() {})
                Call subWait_ms(2000)
            Else
                If boolArmAlreadyClosed Then Exit Sub

                boolArmAlreadyClosed = True
                Beep()
                boolLocationFocused = False
                ' Both timers are stopped first so no tick reconnects or drives the arm while it
                ' is homed and released.
                timerArmWatchDog.Enabled = False
                timerArmUpdate.Enabled = False
                ' Homing runs while torque is still on; the torque is limited and disabled only
                ' afterwards.
                subHome(True)
                subGetArmAccess("subArmExit")
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1) 'set the GOAL_TORQUE to a low value so that gripper reliably releases the hanger
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueEnable, 0) ' disable the Torque in all servos
                UnSafeNativeMethods.dxl_terminate()  'clean up after yourself. This can be called even if the port isn't open
                subReleaseArmAccess()
                boolEnableArm = False
                boolArmConnected = False
                ' Close raises FormClosing again, which re-enters this handler;
                ' boolArmAlreadyClosed was already set above, so that second call exits at once.
                Close()
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subArmExit :  " & ex.ToString)
        End Try

    End Sub

    Private Sub subSegment_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        'increments the selected Joint angle with the mouse wheel.
        Try
            boolStop = False
            boolLocationFocused = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subSegment_MouseWheel:  intArmSegmentSelect = " & intArmSegmentSelect)
            Dim turns As typeArmAngles = ftnGetArmAngles(True)
            ' Segments 1 and 5 have no case here, so the wheel does nothing for them.
            Select Case intArmSegmentSelect

                Case 2
                    ' Windows reports 120 per wheel notch, so each notch turns a joint 6 degrees
                    ' (120 / 20) and the gripper 12 degrees (120 / 10).
                    turns.sngShoulder += e.Delta / 20
                    ' Wrapping into the range of plus or minus 180 first makes the clamp below act
                    ' on the signed form of the angle.
                    turns.sngShoulder = ftnConvertTo180(turns.sngShoulder)
                    turns.sngShoulder = Max(Min(turns.sngShoulder, 115), -70)
                    subMoveArmToNewAngles(turns, 1)

                Case 3
                    turns.sngElbow += e.Delta / 20
                    turns.sngElbow = ftnConvertTo180(turns.sngElbow)
                    ' The elbow range follows the shoulder: with the shoulder at 30 the elbow is
                    ' held between -85 and 145.
                    turns.sngElbow = Max(Min(turns.sngElbow, 115 + turns.sngShoulder), -115 + turns.sngShoulder)
                    subMoveArmToNewAngles(turns, 1)

                Case 4
                    turns.sngWristRotate += e.Delta / 20
                    turns.sngWristRotate = ftnConvertTo180(turns.sngWristRotate)
                    turns.sngWristRotate = Max(Min(turns.sngWristRotate, 150), -150)
                    subMoveArmToNewAngles(turns, 1)

                Case 6
                    turns.sngGripperOpening += e.Delta / 10
                    ' The opening is held between sngGripperOpenAngle and sngGripperClosedAngle.
                    turns.sngGripperOpening = Min(Max(turns.sngGripperOpening, sngGripperOpenAngle), sngGripperClosedAngle)
                    subMoveArmToNewAngles(turns, 1)

            End Select

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subSegment_MouseWheel :  " & ex.ToString)
        End Try

    End Sub

    Private Sub subArm_MouseDown(sender As Object, e As MouseEventArgs) Handles pbxArm.MouseDown
        ' on a left click save the X & Y co-ordinates of the point to a global variable and move the arm to the point.
        Try
            boolLocationFocused = False
            boolMouseDown = True
            If e.Button = MouseButtons.Right Then
                intArmSegmentSelect += 1
                ' A right click cycles the selected segment from 1 to 6 and back to 1.
                If intArmSegmentSelect > 6 Then intArmSegmentSelect = 1
            ElseIf e.Button = MouseButtons.Left Then
                boolStop = False

                Dim tpcDestination As typePointCoordinate = ftnMousePointCoordinate()
                If boolDebugArm Then frmDebug.subWriteLogs(" subArm_MouseDown : tpcDestination = " & CStr(tpcDestination.X) & ", " & CStr(tpcDestination.Y) & ", " & CStr(tpcDestination.Z))

                subInitializeDynamixels(True)  'Reset the goal positions to the present positions

                Call ftnPlaceGripperAtPoint(tpcDestination, 9)

            ElseIf e.Button = MouseButtons.Middle Then
                boolStop = False
                Dim turns As typeArmAngles = ftnGetArmAngles(True)
                ' Only shoulder and elbow are zeroed; the other joints keep their present angles.
                turns.sngShoulder = 0
                turns.sngElbow = 0
                subMoveArmToNewAngles(turns, 9)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subArm_MouseDown :  " & ex.ToString)
        End Try

    End Sub

    Private Sub subArm_MouseUp() Handles pbxArm.MouseUp
        On Error Resume Next
        boolMouseDown = False
    End Sub

    Private Sub subArm_MouseMove() Handles pbxArm.MouseMove
        On Error Resume Next
        Dim tpcMouse As typePointCoordinate = ftnMousePointCoordinate()
        tsslXY.Text = CStr(tpcMouse.Y) & ", " & CStr(tpcMouse.Z)
    End Sub

    Public Function ftnMousePointCoordinate() As typePointCoordinate
        Try
            ' X is always the shoulder base X, so a click only picks points in the plane of the
            ' drawing.
            ftnMousePointCoordinate.X = tjcJointCoordinates.tpcShoulderBase.X
            ' Picture pixels map to arm units at 2 per pixel, with Y measured from a quarter of the
            ' picture box width and then offset by the shoulder base. For example, a pointer 10 px
            ' right of that quarter line gives Y = shoulder base Y + 20. The pointer is taken in the
            ' picture's own pixels, whatever frame the window has around it.
            Dim ptMouse As Point = pbxArm.PointToClient(MousePosition)
            ftnMousePointCoordinate.Y = CInt((-pbxArm.Width * 0.25 + ptMouse.X) * 2 + tjcJointCoordinates.tpcShoulderBase.Y)
            ' Z is measured from half the picture box height and inverted because screen Y grows
            ' downward, so a pointer 10 px above the middle gives Z = shoulder base Z + 20.
            ftnMousePointCoordinate.Z = CInt((pbxArm.Height * 0.5 - ptMouse.Y) * 2 + tjcJointCoordinates.tpcShoulderBase.Z)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnMousePointCoordinate :  " & ex.ToString)
        End Try

    End Function

    Private Sub timerWatchDog_Tick() Handles timerArmWatchDog.Tick
        Try
            If boolEnableArm And Not (boolArmConnected) And Not (boolShutDown) Then 'If the arm has been disconnected run subArmLoad to restart the arm.
                If boolDebugArm Then frmDebug.subWriteLogs(" timerWatchDog_Tick :  boolArmConnected " & boolArmConnected)
                ' subArmLoad may set boolArmConnected, in which case the check below runs in this
                ' same tick.
                subArmLoad(True)
            End If
            If boolEnableArm And boolArmConnected And Not (boolShutDown) Then
                ' The timer is stopped while the serial work runs so a slow tick cannot start
                ' again before it ends; the last line of the Try and the Catch both turn it back
                ' on unless the program is shutting down.
                timerArmWatchDog.Enabled = False
                Dim boolOK As Boolean = False
                If Not boolSimulatedMovement Then
                    subGetArmAccess("timerWatchDog_Tick")
                    ' Any one of IDs 2 to 7 answering the ping counts as connected; the servos are
                    ' set up again only when none answers.
                    For intId As Integer = 2 To 7
                        UnSafeNativeMethods.dxl_ping(intId)
                        If UnSafeNativeMethods.dxl_get_result() = 1 Then
                            boolOK = True
                            Exit For
                        End If
                    Next
                    If Not boolOK Then
                        If boolDebugArm Then frmDebug.subWriteLogs(" timerWatchDog_Tick :  boolOK " & boolOK)
                        subInitializeDynamixels(False)
                    End If
                    subCheckForOverLoad(False)
                    subReleaseArmAccess()
                End If
            End If
            timerArmWatchDog.Enabled = Not (boolShutDown)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in timerWatchDog_Tick :  " & ex.ToString)
            timerArmWatchDog.Enabled = Not (boolShutDown)
            ' Arm access taken in the Try is released here when an exception skips the release
            ' above.
            subReleaseArmAccess()
        End Try

    End Sub

    Public Sub subCheckForOverLoad(ByRef boolCheckNow As Boolean)
        Try

            For i As Integer = 2 To 7 'i = 2 is the first servo to not be fixed
                UnSafeNativeMethods.dxl_ping(i)
                ' Load is checked only on a joint whose last recorded move is more than 8 seconds
                ' old, or on every joint when boolCheckNow is True. A load beyond 200 in either
                ' direction counts as high.
                If timeJointMove(i).AddSeconds(8) < Now() Or boolCheckNow Then
                    If Abs(ftnGetDynaLoad(i)) > 200 Then
                        UnSafeNativeMethods.dxl_write_word(i, 30, UnSafeNativeMethods.dxl_read_word(i, constPresentPosition))  'this command allows the Joint to be rotated by hand if the servo is overloaded.
                        If boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ########################  subCheckForOverLoad :  High Load on Servo " & CStr(i) & "  ########################")
                    End If
                End If

                ' The error flag comes from the last status packet received in this pass; when
                ' set, the joint is handled like an overload and highlighted.
                If UnSafeNativeMethods.dxl_get_rxpacket_error(4) = 1 Then
                    UnSafeNativeMethods.dxl_write_word(i, 30, UnSafeNativeMethods.dxl_read_word(i, constPresentPosition)) 'this command allows the Joint to be rotated by hand if the servo is overloaded.
                    subHighlightDynamixelError(i)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ########################  subCheckForOverLoad :  OverHeat on Servo " & CStr(i) & "  ########################")
                End If
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subCheckForOverLoad :  " & ex.ToString)
        End Try

    End Sub

    Private Sub subTimerUpdate() Handles timerArmUpdate.Tick
        Try
            If boolEnableArm And boolArmConnected And Not (boolShutDown) Then ' boolArmConnected is set True when the dynamixel.dll initialisation procedure is successful.
                ' Stopped while this tick talks to the servos, and turned back on at the end or in
                ' the Catch unless the program is shutting down.
                timerArmUpdate.Enabled = False

                subArmApiControl()
                ' A close request (boolArmClose) has closed the window in the call above, and its
                ' timers must stay off.
                If boolArmAlreadyClosed Then Exit Sub

                Dim boolArmInactive As Boolean = ftnArmInactive()
                subGetArmAccess("timerArmUpdate")

                ' The torque limit has three states: 100 while driving without grasping, 1 while
                ' the arm is inactive and 1023 once it is active again. boolTorqueEnabled records
                ' the last state written, so the limit is only rewritten on a change, and after
                ' driving it is False so the next active tick restores 1023.
                If boolDrivingToDestination Then
                    If Not ftnGripperGraspingObject(taaArmAngles.sngGripperOpening) Then
                        UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 100)
                        ' Restarting servo 2's move time holds off its load check in
                        ' subCheckForOverLoad for 8 seconds.
                        timeJointMove(2) = Now()
                        boolTorqueEnabled = False
                    End If
                ElseIf boolTorqueEnabled And boolArmInactive Then
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1)

                    boolTorqueEnabled = False
                ElseIf Not (boolTorqueEnabled) And Not (boolArmInactive) Then
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023)

                    boolTorqueEnabled = True
                End If

                Dim taaGoalAngles As typeArmAngles = ftnGetArmAngles(False)

                subDisplayDynaParameters()

                subReleaseArmAccess()

                If boolArmConnected Then
                    tsslArmStatus.ForeColor = Color.Green
                    tsslArmStatus.Text = "Operating"
                Else
                    tsslArmStatus.ForeColor = Color.Red
                    tsslArmStatus.Text = "Simulated"
                End If

                Select Case intArmSegmentSelect
                    Case 2
                        tsslJoint.Text = "Shoulder"
                        tsslAngles.Text = taaGoalAngles.sngShoulder.ToString
                        tsslPosition.Text = CStr(tjcJointCoordinates.tpcShoulder.X) & ",  " & CStr(tjcJointCoordinates.tpcShoulder.Y) & ",  " & CStr(tjcJointCoordinates.tpcShoulder.Z)
                    Case 3
                        tsslJoint.Text = "Elbow"
                        tsslAngles.Text = taaGoalAngles.sngElbow.ToString
                        tsslPosition.Text = CStr(tjcJointCoordinates.tpcElbow.X) & ",  " & CStr(tjcJointCoordinates.tpcElbow.Y) & ",  " & CStr(tjcJointCoordinates.tpcElbow.Z)
                    Case 4
                        tsslJoint.Text = "Wrist Rotate"
                        tsslAngles.Text = taaGoalAngles.sngWristRotate.ToString
                        tsslPosition.Text = CStr(tjcJointCoordinates.tpcWristRotate.X) & ",  " & CStr(tjcJointCoordinates.tpcWristRotate.Y) & ",  " & CStr(tjcJointCoordinates.tpcWristRotate.Z)
                    Case 5
                        tsslJoint.Text = "Wrist"
                        tsslAngles.Text = taaGoalAngles.sngWrist.ToString
                        tsslPosition.Text = CStr(tjcJointCoordinates.tpcWrist.X) & ",  " & CStr(tjcJointCoordinates.tpcWrist.Y) & ",  " & CStr(tjcJointCoordinates.tpcWrist.Z)
                    Case 6
                        tsslJoint.Text = "Gripper"
                        tsslAngles.Text = taaGoalAngles.sngGripperOpening.ToString
                        tsslPosition.Text = CStr(tjcJointCoordinates.tpcGripperEnd.X) & ",  " & CStr(tjcJointCoordinates.tpcGripperEnd.Y) & ",  " & CStr(tjcJointCoordinates.tpcGripperEnd.Z)
                    Case Else
                        tsslJoint.Text = "-----"
                        tsslPosition.Text = CStr(tjcJointCoordinates.tpcCamera.X) & ",  " & CStr(tjcJointCoordinates.tpcCamera.Y) & ",  " & CStr(tjcJointCoordinates.tpcCamera.Z)
                End Select
                ' Angles and joint coordinates are stored after the display, so the positions
                ' shown above come from the previous tick.
                taaArmAngles = taaGoalAngles
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaGoalAngles)
                timerArmUpdate.Enabled = True
            End If
            ' subDrawArm runs on every tick, whether the arm is connected or not.
            subDrawArm()
        Catch ex As Exception
            timerArmUpdate.Enabled = Not (boolShutDown)
            frmDebug.subWriteLogs(" EXCEPTION in subTimerUpdate :  " & ex.ToString)
        End Try
    End Sub

End Class
End Namespace
