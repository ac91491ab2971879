' classArm.vb
' This file contains functions related to controlling the dynamixel arm.

Namespace TorreRio
''' <summary>
''' Holds the arm's current joint angles and joint coordinates, either read from the servos or, in
''' simulation mode, kept only in memory. It draws the arm in pbbArm and drives the servos from
''' mouse, button and timer events. Its kinematics methods search for shoulder and elbow angles that
''' reach a point or hold an orientation. Most methods that change taaArmAngles recompute
''' tjcJointCoordinates straight after it through ftnForwardKinematicsCoordinates.
''' </summary>
Public Class classArm
    ''' <summary>
    ''' Shared state that nearly every method reads or rewrites. Angles are in degrees in the
    ''' vertical XZ plane: sngShoulder is the upper arm's angle from +X, and sngElbow is the
    ''' forearm's absolute angle, which is the shoulder angle plus the elbow joint angle.
    ''' tjcJointCoordinates is valid only while it matches taaArmAngles, so any code that changes
    ''' the angles should recompute it before drawing or searching.
    ''' </summary>
    Public taaArmAngles As typeArmAngles, tjcJointCoordinates As typeJointCoordinate  ' local coordinates and angles for bot.
    ''' <summary>
    ''' Together with the closed position this bounds the gripper mapping in ftnGetJointAngle, where
    ''' the span 718 - 519 = 199 positions is scaled to 55: a reading of 718 gives 0 and a reading
    ''' of 519 gives 55.
    ''' </summary>
    Public Const constGripperOpenPosition = 519         ' 519 = Dynamixel 308 A.U. Dynamixel position of wide open gripper
    Public Const constGripperClosedPosition = 718       ' 718 = dynamixel  ~410 A.U. Dynamixel position of LEGO brick gripped firmly
    Public Const constDefaultPortNum As Byte = 3        ' Defined by the software dynamixel library
    Public Const constDefaultBaudNum As Byte = 1        ' Defined by the software dynamixel library
    Const constPresentPosition = &H24S                  ' Constant from Dynamixel SDK = 36 for "Present Position" register
    Public Const constGoalPosition = &H1ES              ' Control Table Address - MX-28 Servo - ROBOTIS e-Manual page 53
    Public Const constCWComplianceMargin = &H1AS
    Public Const constCCWComplianceMargin = &H1BS
    Public Const constMovingSpeed = &H20S               ' Defined by the software dynamixel library
    Public Const constAlarmShutDown = &H12S             ' Defined by the software dynamixel library
    Public Const constTorqueLimit = &H22S               ' Defined by the software dynamixel library
    Public Const constTorqueMax = &HES                  ' Defined by the software dynamixel library
    Public Const constAlarm = &H11S                     ' Defined by the software dynamixel library
    Public Const constLoad = &H28S                      ' Defined by the software dynamixel library
    Public Const constTemperature = &H2BS               ' Defined by the software dynamixel library
    ''' <summary>
    ''' These segment numbers are what intArmSegmentSelect cycles through and what subDrawArmVector
    ''' compares to highlight a segment. They are not always the servo IDs that get commanded:
    ''' selection 4 drives servo 6 and selection 6 drives servo 7 in subSegment_MouseWheel.
    ''' </summary>
    Public constShoulderSegment As Byte = 2                  ' dynamixel servos
    Public constElbowSegment As Byte = 3                  ' dynamixel servos
    Public constWristRSegment As Byte = 4                  ' dynamixel servos
    Public constWristSegment As Byte = 5                  ' dynamixel servos 
    Public constGripperSegment As Byte = 6                  ' dynamixel servos
    ''' <summary>
    ''' When True, no position is written to the servos and ftnGetJointAngle answers from
    ''' taaArmAngles. subInitializeDynamixels sets it from the result of dxl_initialize, and the
    ''' watchdog can call that again at run time.
    ''' </summary>
    Public boolArmSimulationMode As Boolean = False      ' Can be set in debug window.
    ''' <summary>
    ''' Starts at 2, right clicks move it through 2 to 6 and back to 2, and subDrawArmVector draws
    ''' the matching segment in green.
    ''' </summary>
    Public intArmSegmentSelect As Short = constShoulderSegment    ' Keep track of which segment is being moved
    Private boolMouseDown As Boolean = False             ' Keep track of whether the mouse is down.
    ''' <summary>
    ''' Used both as the end of the shoulder scan in the angle form of ftnReverseKinematics and as
    ''' an exclusive limit in ftnValidKinematics. A shoulder or absolute elbow angle of exactly 125
    ''' is therefore rejected.
    ''' </summary>
    Private Const maxJointAngle = 125                    ' Dynamixel max rotation = 150 deg x 2 MX-28

    ''' <summary>
    ''' Angles in degrees. sngWrist and sngWristRotate are normally set equal to sngElbow, so the
    ''' gripper stays in line with the forearm. sngGripperOpening is in the units produced by
    ''' ftnGetJointAngle(7), and subDrawArm uses it as the finger spacing.
    ''' </summary>
    Structure typeArmAngles
        Public sngBaseYX As Single                       ' sngAngleYX and sngAngleXZ
        Public sngBaseXZ As Single                       ' could alternatively be 
        Public sngShoulder As Single
        Public sngElbow As Single
        Public sngWrist As Single
        Public sngWristRotate As Single
        Public sngGripperOpening As Single
    End Structure   ' typeArmAngles

    ''' <summary>
    ''' Chain of points built by ftnForwardKinematicsCoordinates, each one derived from the point
    ''' before it. tpcWristRotate is tpcWristRotateB4Offset shifted sideways by the 22-unit offset,
    ''' and tpcGripperEnd is the point whose distance to a target the reverse kinematics search
    ''' reduces.
    ''' </summary>
    Structure typeJointCoordinate
        Public tpcShoulderBase As typePointCoordinate
        Public tpcShoulder As typePointCoordinate
        Public tpcElbow As typePointCoordinate
        Public tpcWrist As typePointCoordinate
        Public tpcWristRotateB4Offset As typePointCoordinate
        Public tpcWristRotate As typePointCoordinate
        Public tpcGripperEnd As typePointCoordinate
    End Structure   ' typeJointCoordinate

    ''' <summary>
    ''' Startup order matters here. The port is opened, the servos are probed and configured, the
    ''' arm is sent home, and only then are the angles read back and the coordinates rebuilt for
    ''' drawing. Any exception is logged and the form stays open.
    ''' </summary>
    Public Sub frmGotAnArm_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Me.Visible = True            ' Show this form window
            dynamixel.dxl_initialize(constDefaultPortNum, constDefaultBaudNum)
            ' subInitializeDynamixels calls dxl_initialize again and uses that second result to
            ' choose between hardware and simulation mode.
            subInitializeDynamixels()    ' subroutine to Ping servos and check 
            tsslJoint.Text = "Shoulder"  ' default ID = 2 is shoulder.
            subHome(True)
            ' On hardware this reads present positions right after subHome has written goals, so
            ' it shows wherever the servos have reached by then, not necessarily the home pose.
            taaArmAngles = ftnForwardKinematicsAngles()
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            subDrawArm()

        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In frmGotAnArm_Load " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the library's port when the form closes. No servo is stopped first, so each keeps
    ''' its last goal.
    ''' </summary>
    Public Sub subArmExit() Handles Me.FormClosing
        dynamixel.dxl_terminate()   ' Shut down the Dynamxiel SDK driver and COM port resources
    End Sub

    ''' <summary>
    ''' Nudges the selected segment by the wheel delta. In simulation mode a notch of 120 adds 120 /
    ''' 250 = 0.48 degrees to the stored angle, or 0.6 degrees for the gripper. On hardware
    ''' ftnNewPosition adds 120 / 10 = 12 positions to a servo's present position. For the shoulder
    ''' that reading comes from servo 3, which is the servo that gets the unmirrored value in
    ''' ftnSetShoulderPosition.
    ''' </summary>
    Private Sub subSegment_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        Try
            ' The angles are refreshed first so that a simulation increment builds on the latest
            ' values rather than stale ones.
            taaArmAngles = ftnForwardKinematicsAngles()                 ' Keep local taaArmAngles up to date.
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            Select Case intArmSegmentSelect
                Case 0 ' unused
                Case 1
                Case 2 ' Shoulder
                    If boolArmSimulationMode Then
                        taaArmAngles.sngShoulder += e.Delta / 250      ' Dynamixel 0 - 125.
                    Else
                        ftnSetShoulderPosition(ftnNewPosition(3, e.Delta))
                        ' real stuff - see subHighlightDynamixelError(ID As Short) see subWatchDog().
                    End If
                Case 3 ' Elbow
                    If boolArmSimulationMode Then
                        taaArmAngles.sngElbow += e.Delta / 250
                    Else
                        ftnSetElbowPosition(ftnNewPosition(4, -e.Delta))      ' Note negative sign
                    End If
                Case 4 ' Wrist Rotate
                    If boolArmSimulationMode Then
                        taaArmAngles.sngWristRotate += e.Delta / 250
                    Else
                        ftnSetWristRotatePosition(ftnNewPosition(6, e.Delta))
                    End If
                ' The wrist has no wheel control, and selections 0 and 1 do nothing, so for these
                ' the handler just refreshes and redraws.
                Case 5 ' Leave wrist oriented straight up.  we are only interested in moving the mouth around
                Case 6 ' Gripper
                    If boolArmSimulationMode Then
                        taaArmAngles.sngGripperOpening += e.Delta / 200
                    Else
                        ftnSetGripperPosition(ftnNewPosition(7, e.Delta))
                    End If
            End Select
            ' Needed for the simulation branches, which change only taaArmAngles. On hardware the
            ' setter functions have already rebuilt the coordinates.
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            subDrawArm()

        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subSegment_MouseWheel " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the servo's present position plus one tenth of the increment, clamped to 0..1023.
    ''' For example 1020 + 120 / 10 = 1032 becomes 1023, and 5 - 12 = -7 becomes 0. The / operator
    ''' divides in floating point, and the result is rounded when it is stored in the Integer return
    ''' value. If the read throws, the result stays at its default of 0.
    ''' </summary>
    Function ftnNewPosition(ByVal intID As Short, ByVal intIncrement As Short) As Integer
        Try
            ' Read the current ID position and execute a new goal.
            ftnNewPosition = dynamixel.dxl_read_word(intID, constPresentPosition) + intIncrement / 10
            If ftnNewPosition > 1023 Then ftnNewPosition = 1023
            If ftnNewPosition < 0 Then ftnNewPosition = 0
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnNewPosition " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' A right click moves to the next selectable segment and relabels it. A left click asks the
    ''' point form of ftnReverseKinematics to bring the gripper end to the clicked point. A middle
    ''' click asks the angle form for a gripper orientation taken from the click's height. The
    ''' kinematics work on copies, so the shared state changes only through the servo setters once a
    ''' solution is found.
    ''' </summary>
    Private Sub subArm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbbArm.MouseDown
        Dim boolFoundSolution As Boolean, tapLimit As typeArmAngles, tjcMapCoordinates As typeJointCoordinate, tpcDestination As typePointCoordinate
        Try
            boolMouseDown = True
            If e.Button = Windows.Forms.MouseButtons.Right Then
                intArmSegmentSelect += 1
                ' Wraps 6 back to 2, so the 0, 1 and Case Else labels below are never chosen by
                ' this path.
                If intArmSegmentSelect > 6 Then intArmSegmentSelect = 2
                Select Case intArmSegmentSelect
                    Case 0 ' unused
                        tsslJoint.Text = "---"
                    Case 1 ' unused
                        tsslJoint.Text = "---"
                    Case constShoulderSegment
                        tsslJoint.Text = "Shoulder"
                    Case constElbowSegment
                        tsslJoint.Text = "Elbow"
                    Case constWristRSegment
                        tsslJoint.Text = "Wrist Rotate"
                    Case constWristSegment
                        tsslJoint.Text = "Wrist"
                    Case constGripperSegment
                        tsslJoint.Text = "Gripper"
                    Case Else
                        tsslJoint.Text = "-----"
                End Select
            ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                Dim tmcDestination As typeMapCoordinate = ftnMousePosition()
                ' Map Y becomes arm Z because the arm moves in the vertical XZ plane. Y is left at
                ' its default, so the distance checks in the search compare only X and Z unless
                ' the starting coordinates carry a Y value.
                tpcDestination.X = tmcDestination.X
                tpcDestination.Z = tmcDestination.Y
                If booldebugArm Then frmDebug.subWriteCoordinate(" subArm_MouseDown: tmcDestination ", tmcDestination)
                tapLimit = taaArmAngles : tjcMapCoordinates = tjcJointCoordinates
                boolFoundSolution = ftnReverseKinematics(tpcDestination, tapLimit, tjcMapCoordinates)
                If booldebugArm Then frmDebug.subWriteLogs(" subArm_MouseDown: boolFoundSolution = " & boolFoundSolution)
                If boolFoundSolution Then
                    ' The shoulder goes first because ftnSetElbowPosition adds its joint angle to
                    ' the taaArmAngles.sngShoulder that ftnSetShoulderPosition has just stored.
                    ' The elbow servo gets the joint angle, which is the absolute forearm angle
                    ' minus the shoulder angle.
                    ftnSetShoulderPosition(ftnDegreeToPosition(tapLimit.sngShoulder - tapLimit.sngBaseXZ))
                    ftnSetElbowPosition(ftnDegreeToPosition(ftnConvertTo180(tapLimit.sngElbow - tapLimit.sngShoulder)))
                End If
            ElseIf e.Button = Windows.Forms.MouseButtons.Middle Then
                Dim tmcMapCoordinate As typeMapCoordinate = ftnMousePosition()
                ' ftnMousePosition gives Y = +Height/2 at the top edge and -Height/2 at the
                ' bottom, so this maps the click height onto -90..+90 degrees. A click at the top
                ' gives 90, and one at the vertical centre gives 0.
                Dim sngGripperOrientation As Single = tmcMapCoordinate.Y / pbbArm.Height * 180
                Dim tapOrientation As typeArmAngles = taaArmAngles, tjcOrientationCoordinates As typeJointCoordinate = tjcJointCoordinates
                Dim boolFoundOrientation As Boolean = ftnReverseKinematics(sngGripperOrientation, tapOrientation, tjcOrientationCoordinates)
                If boolFoundOrientation Then
                    ' Unlike the left-click path, this branch does not subtract sngBaseXZ from the
                    ' shoulder angle.
                    ftnSetShoulderPosition(ftnDegreeToPosition(tapOrientation.sngShoulder))
                    ftnSetElbowPosition(ftnDegreeToPosition(ftnConvertTo180(tapOrientation.sngElbow - tapOrientation.sngShoulder)))
                End If
            End If
            subDrawArm()
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subArm_MouseDown " & Excpt.ToString)
        End Try
    End Sub

    Private Sub subArm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbbArm.MouseUp
        On Error Resume Next
        boolMouseDown = False
    End Sub

    ''' <summary>
    ''' Shows the pointer in arm coordinates. Turning timerUpdate off and back on restarts its
    ''' interval, so while the mouse keeps moving its redraw tick is held back.
    ''' </summary>
    Private Sub subArm_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbbArm.MouseMove
        On Error Resume Next
        timerUpdate.Enabled = False
        Dim tmcEndMapCoordinate As typeMapCoordinate = ftnMousePosition()
        tsslXY.Text = CInt(tmcEndMapCoordinate.X) & ", " & CInt(tmcEndMapCoordinate.Y)
        timerUpdate.Enabled = True
    End Sub

    ''' <summary>
    ''' Converts the screen pointer position into arm-plane coordinates. The origin sits a quarter
    ''' of the way across pbbArm and halfway down, and Y increases upward. A pointer exactly at that
    ''' spot gives (0, 0), and moving it 10 pixels up gives Y = 10. This must stay the inverse of
    ''' the pixel mapping in subDrawArmVector, or clicks will not land where the arm is drawn. The
    ''' fixed 3 and 28 pixel terms are part of that alignment.
    ''' </summary>
    Function ftnMousePosition() As typeMapCoordinate
        Try
            ftnMousePosition.X = -(pbbArm.Width * 0.25 - (MousePosition.X - Location.X - pbbArm.Location.X - pbbArm.Padding.Left - pbbArm.Margin.Left - 3))
            ftnMousePosition.Y = pbbArm.Height * 0.5 - (MousePosition.Y - Location.Y - pbbArm.Location.Y - pbbArm.Padding.Top - pbbArm.Margin.Top - 28)
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnMousePosition " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the cached gripper end without refreshing it, so the value is only as current as the
    ''' last recompute of tjcJointCoordinates.
    ''' </summary>
    Function ftnGetGripperEndPoint() As typePointCoordinate
        Try
            ftnGetGripperEndPoint = tjcJointCoordinates.tpcGripperEnd
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetGripperEndPoint " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Refreshes the angles and coordinates from the servos, then reports the wrist point as a 2-D
    ''' location, with arm Z placed in the pose's Y, and the wrist's absolute angle as the
    ''' orientation.
    ''' </summary>
    Function ftnGetCameraPose() As typeBotPose
        Try
            taaArmAngles = ftnForwardKinematicsAngles()                 ' Keep local taaArmAngles up to date.
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            ftnGetCameraPose.Location.X = tjcJointCoordinates.tpcWrist.X
            ftnGetCameraPose.Location.Y = tjcJointCoordinates.tpcWrist.Z
            ftnGetCameraPose.Orientation = Me.taaArmAngles.sngWrist
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetCameraPose " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the fixed value (3, 0). Nothing is computed or read from the arm.
    ''' </summary>
    Function ftnGetShoulderBaseCoordinate() As typeMapCoordinate
        Try
            ftnGetShoulderBaseCoordinate.X = 3
            ftnGetShoulderBaseCoordinate.Y = 0
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetCameraPose " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Does the same as a left click, but for a caller-supplied point. It solves on copies of the
    ''' shared state, writes the shoulder and then the elbow servo only when a solution was found,
    ''' and returns whether one was. The log line is written whatever booldebugArm is set to.
    ''' </summary>
    Function ftnSetArmEndPoint(ByRef tpcDestination As typePointCoordinate) As Boolean
        Try
            ' Takes the mouse position - sets the gripper to point to this.  Returns true if solution was found.
            Dim tjcMapCoordinates As typeJointCoordinate, tapLimit As typeArmAngles
            ftnSetArmEndPoint = False
            tapLimit = taaArmAngles : tjcMapCoordinates = tjcJointCoordinates
            ftnSetArmEndPoint = ftnReverseKinematics(tpcDestination, tapLimit, tjcMapCoordinates)
            frmDebug.subWriteLogs(" subArm_MouseDown: ftnSetArmEndPoint = " & ftnSetArmEndPoint)
            If ftnSetArmEndPoint Then
                ftnSetShoulderPosition(ftnDegreeToPosition(tapLimit.sngShoulder - tapLimit.sngBaseXZ))
                ftnSetElbowPosition(ftnDegreeToPosition(ftnConvertTo180(tapLimit.sngElbow - tapLimit.sngShoulder)))
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSetArmEndPoint " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Reads the current angles and, when a flag is set, seeds the shoulder at 90, -70 or 0 with
    ''' the forearm angles zeroed. It then runs the angle form of ftnReverseKinematics, which scans
    ''' shoulder angles starting from that seed. A High flag outranks Low, and Low outranks Mid.
    ''' With no flag the scan starts from the shoulder angle just read.
    ''' </summary>
    Function ftnSetGripperOrientation(sngGripperOrientation As Single, ByVal boolHigh As Boolean, boolLow As Boolean, boolMid As Boolean) As Boolean
        Try
            ftnSetGripperOrientation = False
            Dim taaArmAnglesDesired As typeArmAngles = ftnForwardKinematicsAngles()
            ' The angle form of ftnReverseKinematics only writes this structure and never reads
            ' it, so its starting value does not affect the result.
            Dim tjcJointCoordinatesDesired As typeJointCoordinate = ftnForwardKinematicsCoordinates(Me.taaArmAngles)
            If booldebugArm Then
                frmDebug.subWriteLogs(" ---------------------------------------------------------------------------------------")
                frmDebug.subWriteLogs(" ftnSetGripperOrientation: original taaArmAnglesDesired.sngShoulder = " & taaArmAnglesDesired.sngShoulder)
                frmDebug.subWriteLogs(" ftnSetGripperOrientation: original taaArmAnglesDesired.sngElbow = " & taaArmAnglesDesired.sngElbow)
                frmDebug.subWriteLogs(" ftnSetGripperOrientation: original Elbow joint angle = " & ftnConvertTo180(taaArmAnglesDesired.sngElbow - taaArmAnglesDesired.sngShoulder))
            End If
            If boolHigh Then
                taaArmAnglesDesired.sngShoulder = 90 : taaArmAnglesDesired.sngElbow = 0 : taaArmAnglesDesired.sngWrist = taaArmAnglesDesired.sngElbow : taaArmAnglesDesired.sngWristRotate = taaArmAnglesDesired.sngElbow
            ElseIf boolLow Then
                taaArmAnglesDesired.sngShoulder = -70 : taaArmAnglesDesired.sngElbow = 0 : taaArmAnglesDesired.sngWrist = taaArmAnglesDesired.sngElbow : taaArmAnglesDesired.sngWristRotate = taaArmAnglesDesired.sngElbow
            ElseIf boolMid Then
                taaArmAnglesDesired.sngShoulder = 0 : taaArmAnglesDesired.sngElbow = 0 : taaArmAnglesDesired.sngWrist = taaArmAnglesDesired.sngElbow : taaArmAnglesDesired.sngWristRotate = taaArmAnglesDesired.sngElbow
            End If
            ' For example, with boolHigh the scan tests shoulder angles 90, 95 and so on up to
            ' 125, then 90, 85 and so on down to -125. It stops at the first one where the forearm
            ' held at sngGripperOrientation passes ftnValidKinematics.
            Dim boolFoundSolution As Boolean = ftnReverseKinematics(sngGripperOrientation, taaArmAnglesDesired, tjcJointCoordinatesDesired)
            frmDebug.subWriteLogs(" ftnSetGripperOrientation: boolFoundSolution = " & boolFoundSolution)
            If boolFoundSolution Then
                If booldebugArm Then
                    frmDebug.subWriteLogs(" ftnSetGripperOrientation: taaArmAnglesDesired.sngShoulder = " & taaArmAnglesDesired.sngShoulder)
                    frmDebug.subWriteLogs(" ftnSetGripperOrientation: taaArmAnglesDesired.sngElbow = " & taaArmAnglesDesired.sngElbow)
                    frmDebug.subWriteLogs(" ftnSetGripperOrientation: Elbow joint angle = " & ftnConvertTo180(taaArmAnglesDesired.sngElbow - taaArmAnglesDesired.sngShoulder))
                End If
                ' Shoulder before elbow, for the same reason as in subArm_MouseDown: the elbow
                ' setter adds its joint angle to the shoulder angle stored by the shoulder setter.
                ftnSetShoulderPosition(ftnDegreeToPosition(taaArmAnglesDesired.sngShoulder))
                ftnSetElbowPosition(ftnDegreeToPosition(ftnConvertTo180(taaArmAnglesDesired.sngElbow - taaArmAnglesDesired.sngShoulder)))
                ' Replaces the angles that the two setters derived from servo positions with the
                ' solved ones. tjcJointCoordinates keeps the values the setters computed.
                Me.taaArmAngles = taaArmAnglesDesired
                subDrawArm()
                ftnSetGripperOrientation = True
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSetGripperOrientation " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Chooses a shoulder band from the target height and works out a forearm angle that points
    ''' toward the target. It then hands that angle to ftnSetGripperOrientation along with the band
    ''' flags. Above Z 90 the band is high, below Z -90 it is low, and anywhere else it is mid.
    ''' </summary>
    Function ftnPointGripperAtPoint(ByRef tpcPoint As typePointCoordinate) As Boolean
        Try
            ' -- This may depend on a valid taaArmAngles and tjcJointCoordinates. 
            ftnPointGripperAtPoint = False
            Dim boolHigh As Boolean = (tpcPoint.Z > 90), boolLow As Boolean, boolMid As Boolean
            ' The forearm angles are zeroed before each band sets the shoulder. The angle is then
            ' found from tjcJointCoordinates as they stood on entry, because they are recomputed
            ' only after it.
            taaArmAngles.sngElbow = 0 : taaArmAngles.sngWrist = taaArmAngles.sngElbow : taaArmAngles.sngWristRotate = taaArmAngles.sngElbow
            If tpcPoint.Z > 90 Then
                boolHigh = True : boolLow = False : boolMid = False
                taaArmAngles.sngShoulder = 90
                ' This is the arctangent of the target's height above the stored elbow point
                ' divided by the target's X. For example, a target at X 200 and Z 150 with the
                ' elbow at Z 100 gives atan(50 / 200), about 14 degrees. An X of 0 makes the
                ' Single division infinite, and atan then returns ±π/2.
                taaArmAngles.sngElbow = ftnConvertTo180(ftnRadianToDegree(Math.Atan((tpcPoint.Z - tjcJointCoordinates.tpcElbow.Z) / tpcPoint.X)))
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            ElseIf tpcPoint.Z < -90 Then
                ' Here the shoulder is set to -90, but boolLow makes ftnSetGripperOrientation seed
                ' it at -70 again, and that seed is what the scan starts from.
                boolHigh = False : boolLow = True : boolMid = False
                taaArmAngles.sngShoulder = -90
                taaArmAngles.sngElbow = ftnConvertTo180(ftnRadianToDegree(Math.Atan((tpcPoint.Z - tjcJointCoordinates.tpcElbow.Z) / tpcPoint.X)))
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            Else    ' use the shoulder sensor 
                boolHigh = False : boolLow = False : boolMid = False
                taaArmAngles.sngShoulder = 0
                taaArmAngles.sngElbow = ftnConvertTo180(ftnRadianToDegree(Math.Atan((tpcPoint.Z - tjcJointCoordinates.tpcElbow.Z) / tpcPoint.X)))
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            End If
            ftnPointGripperAtPoint = ftnSetGripperOrientation(taaArmAngles.sngElbow, boolHigh, boolLow, boolMid)
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnPointGripperAtPoint " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Runs only while the form is visible, and turns itself off during the work so that ticks
    ''' cannot overlap. It first pings servos 2 to 7 until one answers with a result of 1. If none
    ''' answers it re-initializes, which may switch to simulation mode. On hardware it then checks
    ''' each servo for overload and for the two error flags. When either check trips, it holds the
    ''' servo at its present position and writes the torque-max reading into the torque limit.
    ''' </summary>
    Private Sub timerWatchDog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerWatchDog.Tick
        Try
            If Me.Visible Then ' not opened - do not simulate it.
                Dim intID As Short, boolFound As Boolean = False
                timerWatchDog.Enabled = False ' Turn off while we are working
                For intIdx As Short = 2 To 7  ' This is the fastest way to figure out if a dynamixel is hooked up or not.
                    dynamixel.dxl_ping(intIdx)
                    If dynamixel.dxl_get_result() = 1 Then
                        boolFound = True
                        Exit For
                    End If
                Next intIdx
                If Not boolFound Then
                    subInitializeDynamixels()
                End If
                If Not boolArmSimulationMode And Me.Visible Then
                    For intID = 2 To 7
                        dynamixel.dxl_ping(intID)
                        ' Overload is checked only on servos with no move commanded for 12
                        ' seconds, going by the time ftnSetDynamixelPosition stamps in
                        ' timeJointMove. Servos that are still heading to a fresh goal are
                        ' skipped.
                        If timeJointMove(intID).AddSeconds(12) < Now() Then
                            ' Only the low ten bits of the load word are compared. A raw reading
                            ' of 1524 becomes 1524 And 1023 = 500, which is not an overload.
                            If (dynamixel.dxl_read_word(intID, constLoad) And 1023) > 1000 Then
                                dynamixel.dxl_write_word(intID, constGoalPosition, dynamixel.dxl_read_word(intID, constPresentPosition))
                                dynamixel.dxl_write_word(intID, constTorqueLimit, dynamixel.dxl_read_word(intID, constTorqueMax))
                                frmDebug.subWriteLogs(" timerWatchDog_Tick:  Overload intID =  " & intID)
                            End If
                        End If
                        ' Check for dynamixel error flags.
                        If (dynamixel.dxl_get_rxpacket_error(32) = 1) Or (dynamixel.dxl_get_rxpacket_error(4) = 1) Then
                            dynamixel.dxl_write_word(intID, constGoalPosition, dynamixel.dxl_read_word(intID, constPresentPosition))
                            dynamixel.dxl_write_word(intID, constTorqueLimit, dynamixel.dxl_read_word(intID, constTorqueMax))
                            subHighlightDynamixelError(intID)
                        End If
                    Next intID
                End If
            End If
            ' The timer is re-enabled on every path, including when the form is hidden and when an
            ' exception is caught.
            timerWatchDog.Enabled = True ' Turn it back on
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in timerWatchDog_Tick " & Excpt.ToString)
            timerWatchDog.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the pose from the servos, redraws it and updates the status texts on hardware
    ''' only. The timer is switched back on only at the end, so an exception leaves it off until
    ''' subArm_MouseMove or subHighlightDynamixelError enables it again.
    ''' </summary>
    Private Sub subTimerUpdate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdate.Tick
        Try
            If Me.Visible And Not boolArmSimulationMode Then ' not opened - do not simulate it.
                timerUpdate.Enabled = False

                taaArmAngles = ftnForwardKinematicsAngles()
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
                subDrawArm()
                ' Following line for testing purposes.  Remember to comment out in production code.
                tsslPosition.Text = CInt(tjcJointCoordinates.tpcGripperEnd.X) & ",  " & CInt(tjcJointCoordinates.tpcGripperEnd.Y) & ",  " & CInt(tjcJointCoordinates.tpcGripperEnd.Z)
                subUpdateDynaParameters()
                ' Shows the absolute shoulder angle next to servo 4's joint angle, which is the
                ' elbow angle relative to the upper arm.
                tsslAngles.Text = taaArmAngles.sngShoulder.ToString & ", " & ftnGetJointAngle(4).ToString
                timerUpdate.Enabled = True
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subTimerUpdate " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a tab-separated table of present position, goal, load and temperature for servos 2 to
    ''' 7. Each value costs one bus read per refresh. In simulation mode only the header line is
    ''' shown.
    ''' </summary>
    Sub subUpdateDynaParameters()
        Try
            Dim strDynaParam As String = "ID  Position" & vbTab & "Goal" & vbTab & "Load" & vbTab & "Temperature"
            If Not boolArmSimulationMode Then
                For intIdx As Short = 2 To 7
                    strDynaParam += vbNewLine & intIdx.ToString & "       " & dynamixel.dxl_read_word(intIdx, constPresentPosition) & vbTab & dynamixel.dxl_read_word(intIdx, constGoalPosition) & vbTab _
                        & dynamixel.dxl_read_word(intIdx, constLoad) & vbTab & dynamixel.dxl_read_byte(intIdx, constTemperature)
                Next intIdx
            End If
            rtbDynaParam.Text = strDynaParam
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subUpdateDynaParameters " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the arm to a fixed stow pose. On hardware that is shoulder 920, which puts servo 2 at
    ''' 104 and servo 3 at 920, elbow 120, which puts servo 4 at 120 and servo 5 at 904, wrist
    ''' rotate 512, and optionally gripper 465. In simulation the shoulder becomes the angle for
    ''' position 920, 920 * 300 / 1024 - 150 ≈ 119.5 degrees before ftnConvertTo180, while the
    ''' forearm angles are set to 0.
    ''' </summary>
    Sub subHome(ByVal boolGripperAdjust As Boolean)
        Try
            If boolArmSimulationMode Then
                taaArmAngles.sngShoulder = ftnPositionToDegree(920)     ' Was 0.  This is the "stow" position!!!!! 
                taaArmAngles.sngElbow = 0
                taaArmAngles.sngWrist = 0
                taaArmAngles.sngWristRotate = 0
                If boolGripperAdjust Then taaArmAngles.sngGripperOpening = ftnPositionToDegree(465)  ' constGripperOpenPosition 519
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            Else
                ftnSetShoulderPosition(920)
                ftnSetElbowPosition(120)
                ftnSetWristRotatePosition(512)
                If boolGripperAdjust Then ftnSetGripperPosition(465)
            End If
            subDrawArm()
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subHome " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' In simulation this just re-homes the arm and leaves the gripper alone. On hardware it first
    ''' holds every servo in place, then rewrites the torque limit from the torque-max reading on
    ''' each servo whose alarm-shutdown byte is nonzero.
    ''' </summary>
    Private Sub butReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReset.Click
        Try
            If boolArmSimulationMode Then
                subHome(False)
            Else
                butStop_Click(sender, e)
                For intIdx As Short = 2 To 7
                    If dynamixel.dxl_read_byte(intIdx, constAlarmShutDown) <> 0 Then
                        dynamixel.dxl_write_word(intIdx, constTorqueLimit, dynamixel.dxl_read_word(intIdx, constTorqueMax))
                    End If
                Next intIdx
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In butReset_Click " & Excpt.ToString)
        End Try
    End Sub

    Private Sub butHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butHome.Click
        On Error Resume Next
        subHome(True)
    End Sub

    ''' <summary>
    ''' Holds each servo at its present position by writing that position back as the goal, and
    ''' rewrites its torque limit from its torque-max reading. In simulation mode nothing happens.
    ''' </summary>
    Private Sub butStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStop.Click
        Try
            If boolArmSimulationMode Then
            Else
                For intID As Short = 2 To 7
                    dynamixel.dxl_write_word(intID, constGoalPosition, dynamixel.dxl_read_word(intID, constPresentPosition))
                    dynamixel.dxl_write_word(intID, constTorqueLimit, dynamixel.dxl_read_word(intID, constTorqueMax))
                Next intID
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In butStop_Click " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the whole arm from tjcJointCoordinates, plus two gripper fingers drawn from
    ''' taaArmAngles. When called off the UI thread it draws nothing and does not marshal the call.
    ''' Drawing goes straight onto the control through CreateGraphics, so it is lost whenever pbbArm
    ''' repaints.
    ''' </summary>
    Sub subDrawArm()
        ' Do not Invoke.  Instead, let subTimerUpdate.Tick handle the Invoke.
        Try
            If Not Me.InvokeRequired Then ' Only invoke once. Not multiple times when MouseMove is fired.
                Using grClear As Graphics = pbbArm.CreateGraphics()
                    grClear.Clear(Drawing.Color.LightGray)
                End Using
                ' A zero-length segment, so in effect this only draws the joint circle at the
                ' shoulder.
                subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcShoulder, constShoulderSegment, False)
                subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, constShoulderSegment, False)
                subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotateB4Offset, constElbowSegment, False)
                subDrawArmVector(tjcJointCoordinates.tpcWristRotateB4Offset, tjcJointCoordinates.tpcWrist, constWristRSegment, False)
                ' Each finger starts half the opening to the side of the wrist, at the wrist angle
                ' ±90, and runs 108 units along the wrist angle. For example, with an opening of
                ' 40 and a wrist angle of 0, the bases are 20 above and 20 below the wrist and the
                ' tips are 108 further along +X.
                Dim tpcGripperEndPlus As typePointCoordinate = ftnPointFromPoint(tjcJointCoordinates.tpcWrist, taaArmAngles.sngGripperOpening / 2, taaArmAngles.sngWrist + 90)
                subDrawArmVector(tjcJointCoordinates.tpcWrist, tpcGripperEndPlus, constGripperSegment, False)
                Dim tpcGripperOpeningPlus As typePointCoordinate = ftnPointFromPoint(tpcGripperEndPlus, 108, taaArmAngles.sngWrist)
                subDrawArmVector(tpcGripperEndPlus, tpcGripperOpeningPlus, constGripperSegment, False)
                tpcGripperEndPlus = ftnPointFromPoint(tjcJointCoordinates.tpcWrist, taaArmAngles.sngGripperOpening / 2, taaArmAngles.sngWrist - 90)
                subDrawArmVector(tjcJointCoordinates.tpcWrist, tpcGripperEndPlus, constGripperSegment, False)
                tpcGripperOpeningPlus = ftnPointFromPoint(tpcGripperEndPlus, 108, taaArmAngles.sngWrist)
                subDrawArmVector(tpcGripperEndPlus, tpcGripperOpeningPlus, constGripperSegment, False)
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subDrawArm " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Maps arm coordinates to pixels by moving the origin to a quarter of the width and half the
    ''' height, then flipping Z so that up is positive. With a 400 × 300 box, (0, 0) maps to pixel
    ''' (100, 150) and (100, 50) maps to (200, 100). The line is 8 pixels wide: crimson for an
    ''' error, green for the selected segment, otherwise black. A blue joint circle is drawn at the
    ''' end point.
    ''' </summary>
    Sub subDrawArmVector(tpcStartCoordinate As typePointCoordinate, tpcEndCoordinate As typePointCoordinate, intArmSegment As Short, boolError As Boolean)
        Try
            If Not InvokeRequired Then
                tpcStartCoordinate.X += pbbArm.Width * 0.25 : tpcStartCoordinate.Z += pbbArm.Height * 0.5
                tpcStartCoordinate.Z = pbbArm.Height - tpcStartCoordinate.Z
                tpcEndCoordinate.X += pbbArm.Width * 0.25 : tpcEndCoordinate.Z += pbbArm.Height * 0.5
                tpcEndCoordinate.Z = pbbArm.Height - tpcEndCoordinate.Z
                Using grArm As Graphics = pbbArm.CreateGraphics()
                If boolError Then
                    Dim penArmSegment As New Pen(Brushes.Crimson) : penArmSegment.Width = 8
                    grArm.DrawLine(penArmSegment, tpcStartCoordinate.X, tpcStartCoordinate.Z, tpcEndCoordinate.X, tpcEndCoordinate.Z) : penArmSegment.Dispose()
                ElseIf intArmSegment = intArmSegmentSelect Then
                    Dim penArmSegment As New Pen(Brushes.Green) : penArmSegment.Width = 8
                    grArm.DrawLine(penArmSegment, tpcStartCoordinate.X, tpcStartCoordinate.Z, tpcEndCoordinate.X, tpcEndCoordinate.Z) : penArmSegment.Dispose()
                Else    ' Arbitrary line from P1 to P2
                    Dim penArmSegment As New Pen(Brushes.Black) : penArmSegment.Width = 8
                    grArm.DrawLine(penArmSegment, tpcStartCoordinate.X, tpcStartCoordinate.Z, tpcEndCoordinate.X, tpcEndCoordinate.Z) : penArmSegment.Dispose()
                End If
                subDrawSmallCircleArm(tpcEndCoordinate, True)
                grArm.Flush()
                End Using
                pbbArm.CreateGraphics().Dispose()
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDrawArmVector " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a filled 24-pixel circle centred on a point that is already in pixels. A point at
    ''' exactly pixel (0, 0) is skipped. Blue is used when boolBlue is set, green otherwise, and the
    ''' one caller in view passes True.
    ''' </summary>
    Sub subDrawSmallCircleArm(tpcCoordinate As typePointCoordinate, boolBlue As Boolean)
        Try
            If Not InvokeRequired Then
                Using grCircle As Graphics = pbbArm.CreateGraphics()
                If Not (tpcCoordinate.X = 0 And tpcCoordinate.Z = 0) And boolBlue Then ' This can happen sometimes during initialization.
                    grCircle.DrawArc(Pens.Blue, tpcCoordinate.X - 12, tpcCoordinate.Z - 12, 24, 24, 0, 360)
                    grCircle.FillEllipse(Brushes.Blue, tpcCoordinate.X - 12, tpcCoordinate.Z - 12, 24, 24)
                ElseIf Not (tpcCoordinate.X = 0 And tpcCoordinate.Z = 0) Then ' This can happen sometimes during initialization.
                    grCircle.DrawArc(Pens.Green, tpcCoordinate.X - 12, tpcCoordinate.Z - 12, 24, 24, 0, 360)
                    grCircle.FillEllipse(Brushes.Green, tpcCoordinate.X - 12, tpcCoordinate.Z - 12, 24, 24)
                End If
                grCircle.Flush()
                End Using
                pbbArm.CreateGraphics().Dispose()
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDrawSmallCircleArm " & Excpt.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Chooses the operating mode from dxl_initialize. A result of 0 means simulation, shown in
    ''' red. Anything else means hardware: the CW compliance margin is set to 4 on servos 2 to 5,
    ''' and moving speed is set to 50 on servos 2 and 3 and to 100 on servos 4 and 5. Either way the
    ''' pose is then refreshed and redrawn.
    ''' </summary>
    Sub subInitializeDynamixels()
        Try
            If dynamixel.dxl_initialize(constDefaultPortNum, constDefaultBaudNum) = 0 Then
                tsslArmStatus.ForeColor = Color.Red : tsslArmStatus.Text = "Simulated"
                ' Every statement after Then on this single-line If belongs to the condition. The
                ' angles are therefore seeded only when switching from hardware into simulation,
                ' and a repeated call in simulation keeps the angles already there.
                If Not boolArmSimulationMode Then taaArmAngles.sngShoulder = 100 : taaArmAngles.sngElbow = 0 : taaArmAngles.sngWrist = taaArmAngles.sngElbow : taaArmAngles.sngWristRotate = taaArmAngles.sngElbow
                boolArmSimulationMode = True
            Else
                boolArmSimulationMode = False
                tsslArmStatus.ForeColor = Color.Green : tsslArmStatus.Text = "Operating"
                dynamixel.dxl_write_byte(5, constCWComplianceMargin, 4)   ' Make the compliance tighter
                dynamixel.dxl_write_byte(4, constCWComplianceMargin, 4)   ' Make the compliance tighter
                dynamixel.dxl_write_byte(2, constCWComplianceMargin, 4)   ' Make the compliance tighter
                dynamixel.dxl_write_byte(3, constCWComplianceMargin, 4)   ' Make the compliance tighter
                dynamixel.dxl_write_word(2, constMovingSpeed, 50)           ' Shoulder 
                dynamixel.dxl_write_word(3, constMovingSpeed, 50)           ' Shoulder 
                dynamixel.dxl_write_word(4, constMovingSpeed, 100)
                dynamixel.dxl_write_word(5, constMovingSpeed, 100)
            End If
            ' In simulation, ftnForwardKinematicsAngles answers from taaArmAngles, so the seeded
            ' angles carry through to the drawing.
            taaArmAngles = ftnForwardKinematicsAngles()
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            subDrawArm()
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subInitializeDynamixels " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The two shoulder servos get mirrored goals: position 700 sends 324 to servo 2 and 700 to
    ''' servo 3. VB's And evaluates both calls, so both servos are written even if the first write
    ''' fails. The stored shoulder angle and the coordinates are updated whether or not the writes
    ''' succeed.
    ''' </summary>
    Function ftnSetShoulderPosition(ByVal intPosition As Short) As Boolean
        ftnSetShoulderPosition = ftnSetDynamixelPosition(2, 1024 - intPosition) And ftnSetDynamixelPosition(3, intPosition)
        ' The above is to compensate just a couple of servos in the arm moved in the opposite direction.
        taaArmAngles.sngShoulder = ftnPositionToDegree(intPosition)         ' This is local variable
        tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
        If booldebugArm Then frmDebug.subWriteLogs(" ftnSetShoulderPosition: taaArmAngles.sngShoulder = " & taaArmAngles.sngShoulder)
    End Function

    ''' <summary>
    ''' Servo 4 gets the position and servo 5 gets 1024 minus it. The absolute forearm angle becomes
    ''' this joint angle plus the stored shoulder angle, and the wrist angles copy it, so the
    ''' shoulder must already be current when this is called.
    ''' </summary>
    Function ftnSetElbowPosition(ByVal intPosition As Short) As Boolean
        On Error Resume Next
        ftnSetElbowPosition = ftnSetDynamixelPosition(4, intPosition) And ftnSetDynamixelPosition(5, 1024 - intPosition)
        ' The above is to compensate just a couple of servos in the arm moved in the opposite direction.
        taaArmAngles.sngElbow = ftnPositionToDegree(intPosition) + taaArmAngles.sngShoulder     ' this is a local variable
        taaArmAngles.sngWristRotate = taaArmAngles.sngElbow
        taaArmAngles.sngWrist = taaArmAngles.sngElbow
        tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
        If booldebugArm Then frmDebug.subWriteLogs(" ftnSetElbowPosition: taaArmAngles.sngElbow = " & taaArmAngles.sngElbow)
    End Function

    Function ftnSetWristRotatePosition(ByVal intPosition As Short) As Boolean
        On Error Resume Next
        ftnSetWristRotatePosition = ftnSetDynamixelPosition(6, intPosition)
    End Function

    Function ftnSetGripperPosition(ByVal intPosition As Short) As Boolean
        On Error Resume Next
        ftnSetGripperPosition = ftnSetDynamixelPosition(7, intPosition)
    End Function

    ''' <summary>
    ''' Clamps the goal to 0..1023. For example 1024 - 0 = 1024 is written as 1023. On hardware it
    ''' writes the goal, succeeds only when the result code is 1 and neither error flag is set, and
    ''' stamps the move time that the watchdog reads. On failure it holds the servo, rewrites its
    ''' torque limit from the torque-max reading and highlights the segment. In simulation nothing
    ''' is written and the result stays False.
    ''' </summary>
    Function ftnSetDynamixelPosition(ByVal intID As Short, ByVal intPosition As Short) As Boolean
        Try
            ftnSetDynamixelPosition = False
            If booldebugArm Then frmDebug.subWriteLogs(" ftnSetDynamixelPosition: intID = " & intID & ", intPosition = " & intPosition)
            If intPosition > 1023 Then intPosition = 1023
            If intPosition < 0 Then intPosition = 0
            If Not boolArmSimulationMode Then
                dynamixel.dxl_write_word(intID, constGoalPosition, intPosition)
                ftnSetDynamixelPosition = (dynamixel.dxl_get_result() = 1) And Not (dynamixel.dxl_get_rxpacket_error(32) = 1) And Not (dynamixel.dxl_get_rxpacket_error(4) = 1)
                timeJointMove(intID) = Now() ' used by watchdog.
                If Not ftnSetDynamixelPosition Then
                    dynamixel.dxl_write_word(intID, constGoalPosition, dynamixel.dxl_read_word(intID, constPresentPosition))
                    dynamixel.dxl_write_word(intID, constTorqueLimit, dynamixel.dxl_read_word(intID, constTorqueMax))
                    subHighlightDynamixelError(intID)
                End If
            End If
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnSetDynamixelPosition " & Excpt.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Shows one message box with many register readings for a single servo. The reads run left to
    ''' right, so the Timeout line tests the result code of the torque-enable read just before it.
    ''' </summary>
    Sub subDisplayDynamixelValues(ByVal intID As Short)
        Try
            MsgBox("ERROR:  " & vbNewLine & "Goal (R) = " & dynamixel.dxl_read_word(intID, constGoalPosition) & vbNewLine _
                       & "Present Position = " & dynamixel.dxl_read_word(intID, constPresentPosition) _
                       & vbNewLine & "Speed = " & dynamixel.dxl_read_word(intID, constMovingSpeed) _
                       & vbNewLine & "CW Angle Limit = " & dynamixel.dxl_read_word(intID, 6) _
                       & vbNewLine & "CCW Angle Limit = " & dynamixel.dxl_read_word(intID, 8) _
                       & vbNewLine & "CW Compliance = " & dynamixel.dxl_read_byte(intID, constCWComplianceMargin) _
                       & vbNewLine & "CCW Compliance = " & dynamixel.dxl_read_byte(intID, constCCWComplianceMargin) _
                       & vbNewLine & "Torque Limit = " & dynamixel.dxl_read_word(intID, constTorqueLimit) _
                       & vbNewLine & "Torque Enable = " & dynamixel.dxl_read_byte(intID, 24) _
                       & vbNewLine & "Timeout = " & (dynamixel.dxl_get_result() = 6) _
                       & vbNewLine & "High limit T = " & dynamixel.dxl_read_byte(intID, 11) _
                       & vbNewLine & "Temperature = " & dynamixel.dxl_read_byte(intID, constTemperature) _
                       & vbNewLine & "Low limit V = " & dynamixel.dxl_read_byte(intID, 12) _
                       & vbNewLine & "High limit V = " & dynamixel.dxl_read_byte(intID, 13) _
                       & vbNewLine & "Voltage = " & dynamixel.dxl_read_byte(intID, 42) _
                       & "Alarm Shutdown = " & dynamixel.dxl_read_byte(intID, constAlarmShutDown))
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDisplayDynamixelValues " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the segment that servo intID moves in crimson: servos 2 and 3 the upper arm, 4 and 5
    ''' the forearm up to tpcWristRotate, 6 the wrist offset, and 7 the gripper. Pausing and
    ''' re-enabling timerUpdate restarts its interval, which holds off the next redraw that would
    ''' paint over the highlight.
    ''' </summary>
    Sub subHighlightDynamixelError(ByVal intID As Short)
        Try
            timerUpdate.Enabled = False
            Select Case intID
                Case 2
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, constShoulderSegment, True)
                Case 3
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, constShoulderSegment, True)
                Case 4
                    subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotate, constElbowSegment, True)
                Case 5
                    subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotate, constElbowSegment, True)
                Case 6
                    subDrawArmVector(tjcJointCoordinates.tpcWristRotate, tjcJointCoordinates.tpcWrist, constWristRSegment, True)
                Case 7
                    subDrawArmVector(tjcJointCoordinates.tpcWrist, tjcJointCoordinates.tpcGripperEnd, constGripperSegment, True)
                Case 8
                    subDrawArmVector(tjcJointCoordinates.tpcShoulderBase, tjcJointCoordinates.tpcShoulder, constShoulderSegment, True)
                Case 9
                    subDrawArmVector(tjcJointCoordinates.tpcWrist, tjcJointCoordinates.tpcGripperEnd, constWristSegment, True)
            End Select
            ' Following line for testing purposes.  Remember to comment out in production code.
            frmDebug.subWriteLogs(" subHighlightDynamixelError:  intID =  " & intID)
            timerUpdate.Enabled = True
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subHighlightDynamixelError " & Excpt.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' On hardware this converts the present position to degrees. For servo 7 it instead reflects
    ''' readings below the open position about that position, then scales the distance from the
    ''' closed position by 55 / 199. For example, 500 becomes 538, which gives (718 - 538) * 55 /
    ''' 199 ≈ 49.7. In simulation the values come from taaArmAngles, with servos 4 to 6 reporting
    ''' the elbow angle relative to the shoulder. Servos 8 and 9 return 0.
    ''' </summary>
    Function ftnGetJointAngle(ByVal intID As Short) As Single
        Try
            If Not boolArmSimulationMode Then
                ftnGetJointAngle = ftnPositionToDegree(dynamixel.dxl_read_word(intID, constPresentPosition))
                If intID = 7 Then ' fix the gripper value.
                    ftnGetJointAngle = dynamixel.dxl_read_word(intID, constPresentPosition)
                    If ftnGetJointAngle < constGripperOpenPosition Then
                        ftnGetJointAngle = constGripperOpenPosition + (constGripperOpenPosition - ftnGetJointAngle)
                    End If
                    ftnGetJointAngle = (constGripperClosedPosition - ftnGetJointAngle) * 55 / 199
                End If
            Else
                Select Case intID
                    Case 2
                        ftnGetJointAngle = ftnConvertTo180(taaArmAngles.sngShoulder)
                    Case 3
                        ftnGetJointAngle = ftnConvertTo180(taaArmAngles.sngShoulder)
                    Case 4
                        ftnGetJointAngle = ftnConvertTo180(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                    Case 5
                        ftnGetJointAngle = ftnConvertTo180(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                    Case 6
                        ftnGetJointAngle = ftnConvertTo180(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                    Case 7
                        ftnGetJointAngle = taaArmAngles.sngGripperOpening
                    Case 8 ' reserved for omni
                    Case 9 ' reserved for omni
                End Select
            End If

        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnGetJointAngle " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Maps a servo position onto degrees centred on 0: 0 gives -150, 512 gives 0 and 1023 gives
    ''' about 149.7. The result is then passed through ftnConvertTo180.
    ''' </summary>
    Function ftnPositionToDegree(ByVal intPosition As Short) As Single
        On Error Resume Next
        ftnPositionToDegree = ftnConvertTo180(intPosition * 300 / 1024 - 150)
    End Function

    ''' <summary>
    ''' The inverse of ftnPositionToDegree. The offset angle is stored in the Short return value
    ''' first, which rounds it to a whole degree before it is scaled. For example, 30 degrees gives
    ''' 180, then 614.4, stored as 614. Reading 614 back gives about 29.9 degrees.
    ''' </summary>
    Function ftnDegreeToPosition(ByVal sngDegree As Single) As Short
        On Error Resume Next
        ftnDegreeToPosition = ftnConvertTo180(sngDegree) + 150
        ftnDegreeToPosition = ftnDegreeToPosition / 300 * 1024
    End Function
    ''' <summary>
    ''' Builds angles from the servos, or from the stored angles in simulation. The forearm angle
    ''' adds servo 4's joint angle to the shoulder angle stored in the field, not the one just read.
    ''' The wrist angles copy the stored forearm angle. Callers assign the result back to
    ''' taaArmAngles, so sngBaseYX and sngBaseXZ are reset to 0 each time.
    ''' </summary>
    Function ftnForwardKinematicsAngles() As classArm.typeArmAngles
        Try
            ftnForwardKinematicsAngles.sngShoulder = ftnGetJointAngle(3)
            ftnForwardKinematicsAngles.sngElbow = ftnConvertTo180(taaArmAngles.sngShoulder + ftnGetJointAngle(4))
            ftnForwardKinematicsAngles.sngWrist = taaArmAngles.sngElbow
            ftnForwardKinematicsAngles.sngWristRotate = taaArmAngles.sngElbow
            ftnForwardKinematicsAngles.sngGripperOpening = ftnGetJointAngle(7)
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnForwardKinematicsAngles " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Forward kinematics in the XZ plane from the origin. The elbow is 175 units out at the
    ''' shoulder angle. The next point is 67 further along the forearm angle, then a 22-unit
    ''' sideways offset at the wrist angle minus 90, then the gripper end 108 along the wrist angle.
    ''' With all angles 0 this gives the elbow at (175, 0), then (242, 0), the wrist at (242, -22)
    ''' and the gripper end at (350, -22). The parameter shadows the field and is only read.
    ''' </summary>
    Function ftnForwardKinematicsCoordinates(ByRef taaArmAngles As classArm.typeArmAngles) As classArm.typeJointCoordinate
        Try
            ftnForwardKinematicsCoordinates.tpcShoulderBase.Z = 0
            ftnForwardKinematicsCoordinates.tpcShoulder = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcShoulderBase, 0, 0)
            ftnForwardKinematicsCoordinates.tpcElbow = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcShoulder, 175, taaArmAngles.sngShoulder)
            ftnForwardKinematicsCoordinates.tpcWristRotateB4Offset = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcElbow, 67, taaArmAngles.sngElbow)
            ftnForwardKinematicsCoordinates.tpcWristRotate = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWristRotateB4Offset, 22, ftnConvertTo180(taaArmAngles.sngWrist - 90))
            ftnForwardKinematicsCoordinates.tpcWrist = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWristRotate, 0, taaArmAngles.sngElbow)
            ftnForwardKinematicsCoordinates.tpcGripperEnd = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWrist, 108, taaArmAngles.sngWrist)
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnForwardKinematicsCoordinates " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Searches for a shoulder angle at which the forearm, wrist and gripper can all point along
    ''' the desired angle and still pass ftnValidKinematics. It scans upward from the current
    ''' shoulder in 5-degree steps to 125, then downward to -125. For example, a start of 12.3 tries
    ''' 12.3, 17.3 and so on up to 122.3, then 12.3, 7.3 and so on down to -122.3. On failure it
    ''' beeps and leaves both ByRef arguments as they were.
    ''' </summary>
    Function ftnReverseKinematics(sngGripperAngleDesired As Single, ByRef taaArmAngles As classArm.typeArmAngles, ByRef tjcJointCoordinates As classArm.typeJointCoordinate) As Boolean
        Try
            ftnReverseKinematics = False
            Dim sngIndex, sngOrigShoulder As Single
            sngOrigShoulder = taaArmAngles.sngShoulder
            frmDebug.subWriteLogs(" ftnReverseKinematics: original taaArmAngles.sngShoulder = " & taaArmAngles.sngShoulder)
            frmDebug.subWriteLogs(" ftnReverseKinematics: original taaArmAngles.sngElbow = " & taaArmAngles.sngElbow)
            For sngIndex = sngOrigShoulder To maxJointAngle Step 5
                ftnReverseKinematics = ftnValidDesiredKinematics(sngGripperAngleDesired, sngIndex)
                If ftnReverseKinematics Then Exit For
            Next sngIndex
            If Not ftnReverseKinematics Then
                For sngIndex = sngOrigShoulder To -maxJointAngle Step -5
                    ftnReverseKinematics = ftnValidDesiredKinematics(sngGripperAngleDesired, sngIndex)
                    If ftnReverseKinematics Then Exit For
                Next sngIndex
            End If
            If Not ftnReverseKinematics Then
                Beep()
            Else
                ' After Exit For, sngIndex still holds the shoulder angle that passed, so it can
                ' be used as the solution.
                taaArmAngles.sngShoulder = sngIndex : taaArmAngles.sngWrist = sngGripperAngleDesired : taaArmAngles.sngWristRotate = sngGripperAngleDesired
                taaArmAngles.sngElbow = ftnConvertTo180(sngGripperAngleDesired)
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles) ' Assuming local matches we can save a step here.
            End If
            frmDebug.subWriteLogs(" ftnReverseKinematics:  = " & ftnReverseKinematics)
            frmDebug.subWriteLogs(" ftnReverseKinematics: taaArmAngles.sngShoulder = " & taaArmAngles.sngShoulder)
            frmDebug.subWriteLogs(" ftnReverseKinematics: taaArmAngles.sngElbow = " & taaArmAngles.sngElbow)
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnReverseKinematics " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Point-reaching inverse kinematics by restarts. It hill-climbs from the current angles, then
    ''' from the shoulder turned by +90, +180 and +270 degrees, and stops at the first start that
    ''' ends within 10 units of the target with valid kinematics. For example, a shoulder of 30
    ''' gives starts of 30, 120, and 210 and 300 after ftnConvertTo180. Only a success copies the
    ''' angles and coordinates back to the caller.
    ''' </summary>
    Function ftnReverseKinematics(tpcTarget As typePointCoordinate, ByRef taaArmAngles As classArm.typeArmAngles, ByRef tjcJointCoordinates As classArm.typeJointCoordinate) As Boolean
        Try
            Dim taaArmAnglesTemp As typeArmAngles = taaArmAngles, tjcJointCoordinatesTemp As typeJointCoordinate = tjcJointCoordinates
            ftnReverseKinematics = False ' default to fail.
            frmDebug.subWriteLogs("ftnReverseKinematics: sngShoulder + 0 <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<< ")
            ftnReverseKinematics = ftnFindBetterAnglesTop(tpcTarget, False, taaArmAnglesTemp, tjcJointCoordinatesTemp)
            If Not ftnReverseKinematics Then
                ' Each restart copies the caller's angles again and rebuilds matching coordinates,
                ' because ftnFindBetterAnglesTop relies on the coordinates it is given matching
                ' the angles.
                taaArmAnglesTemp = taaArmAngles : taaArmAnglesTemp.sngShoulder = ftnConvertTo180(taaArmAngles.sngShoulder + 90)
                tjcJointCoordinatesTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTemp)
                frmDebug.subWriteLogs("ftnReverseKinematics: sngShoulder + 90 <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<< ")
                ftnReverseKinematics = ftnFindBetterAnglesTop(tpcTarget, False, taaArmAnglesTemp, tjcJointCoordinatesTemp)
            End If
            If Not ftnReverseKinematics Then
                taaArmAnglesTemp = taaArmAngles : taaArmAnglesTemp.sngShoulder = ftnConvertTo180(taaArmAngles.sngShoulder + 180)
                tjcJointCoordinatesTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTemp)
                frmDebug.subWriteLogs("ftnReverseKinematics: sngShoulder + 180 <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<< ")
                ftnReverseKinematics = ftnFindBetterAnglesTop(tpcTarget, False, taaArmAnglesTemp, tjcJointCoordinatesTemp)
            End If
            If Not ftnReverseKinematics Then
                taaArmAnglesTemp = taaArmAngles : taaArmAnglesTemp.sngShoulder = ftnConvertTo180(taaArmAngles.sngShoulder + 270)
                tjcJointCoordinatesTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTemp)
                frmDebug.subWriteLogs("ftnReverseKinematics: sngShoulder + 270 <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<< ")
                ftnReverseKinematics = ftnFindBetterAnglesTop(tpcTarget, False, taaArmAnglesTemp, tjcJointCoordinatesTemp)
            End If
            If Not ftnReverseKinematics Or Not ftnValidKinematics(taaArmAnglesTemp) Then Beep() : Exit Function
            taaArmAngles = taaArmAnglesTemp
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAnglesTemp)

        Catch Excpt As Exception
            ftnReverseKinematics = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnReverseKinematics " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Repeats single improvement steps until one of four things happens: the gripper end is within
    ''' 10 units of the target, a step leaves it exactly where it was, 5 seconds have passed, or
    ''' boolShutDown is set. It succeeds only if the end is within 10 units and ftnValidKinematics
    ''' passes. Otherwise the starting angles are restored. The coordinates passed in must match the
    ''' angles, because the first distance is measured from them.
    ''' </summary>
    Function ftnFindBetterAnglesTop(tpcTarget As typePointCoordinate, boolDrawArm As Boolean, ByRef taaArmAngles As typeArmAngles, ByRef tjcJointCoordinates As typeJointCoordinate) As Boolean
        Dim taaArmAnglesOrig As typeArmAngles = taaArmAngles
        Try
            ' The stall check is seeded with the wrist point, which is a 108-unit segment away
            ' from the gripper end, so it cannot end the loop before the first step.
            Dim timeEnd As Date = Now.AddSeconds(5), tpcGripperEndOriginal As typePointCoordinate = tjcJointCoordinates.tpcWrist
            If booldebugArm Then frmDebug.subWriteLogs(">>>>> ftnFindBetterAnglesTop: ==================  START =========================================================")
            If booldebugArm Then frmDebug.subWriteLogs(">>>>> ftnFindBetterAnglesTop: taaArmAngles = " & taaArmAngles.sngShoulder & ", " & taaArmAngles.sngElbow)
            Do While ((ftnDistanceBetweenPoints(tpcTarget, tjcJointCoordinates.tpcGripperEnd) >= 10) And Not ftnPointsAreSame(tpcGripperEndOriginal, tjcJointCoordinates.tpcGripperEnd) And Now < timeEnd And Not boolShutDown)
                tpcGripperEndOriginal = tjcJointCoordinates.tpcGripperEnd
                ftnFindBetterAngles(tpcTarget, taaArmAngles, tjcJointCoordinates)
                If boolDrawArm Then subDrawArm()
            Loop
            ftnFindBetterAnglesTop = (ftnDistanceBetweenPoints(tpcTarget, tjcJointCoordinates.tpcGripperEnd) < 10) And ftnValidKinematics(taaArmAngles)
            If Not ftnFindBetterAnglesTop Then taaArmAngles = taaArmAnglesOrig : tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)

        Catch Excpt As Exception
            ftnFindBetterAnglesTop = False
            taaArmAngles = taaArmAnglesOrig : tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            frmDebug.subWriteLogs(" EXCEPTION in ftnFindBetterAnglesTop " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' One descent step. The step size comes from the current error, and the method tries the eight
    ''' neighbours made by adding -step, 0 or +step to the shoulder and the forearm angle, leaving
    ''' out the unchanged pair. VB's Or evaluates every call, and the best distance is passed ByRef,
    ''' so each candidate must beat the best found so far. All eight are offsets from the starting
    ''' angles, not from the running best.
    ''' </summary>
    Function ftnFindBetterAngles(tpcGripperTarget As typePointCoordinate, ByRef taaArmAngles As classArm.typeArmAngles, ByRef tjcJointCoordinates As classArm.typeJointCoordinate) As Boolean
        Dim taaArmAnglesOrig As typeArmAngles = taaArmAngles
        Try
            Dim sngShoulderAngleBest As Single, sngElbowAngleBest As Single, sngBestErrorDistance As Single, sngAngleAdjustment As Single
            sngShoulderAngleBest = taaArmAnglesOrig.sngShoulder : sngElbowAngleBest = taaArmAnglesOrig.sngElbow
            sngBestErrorDistance = ftnDistanceBetweenPoints(tpcGripperTarget, tjcJointCoordinates.tpcGripperEnd)
            sngAngleAdjustment = ftnAngleAdjustment(sngBestErrorDistance)
            If booldebugArm Then frmDebug.subWriteLogs(" -- ftnFindBetterAngles: sngBestErrorDistance = " & sngBestErrorDistance & "  ///   sngAngleAdjustment = " & sngAngleAdjustment)
            ftnFindBetterAngles = ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder + sngAngleAdjustment), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow + sngAngleAdjustment), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder + sngAngleAdjustment), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow - sngAngleAdjustment), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder - sngAngleAdjustment), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow - sngAngleAdjustment), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder - sngAngleAdjustment), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow + sngAngleAdjustment), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow + sngAngleAdjustment), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow - sngAngleAdjustment), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder + sngAngleAdjustment), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow), sngElbowAngleBest)
            ftnFindBetterAngles = ftnFindBetterAngles Or ftnTryDifferentAngles(sngBestErrorDistance, tpcGripperTarget, ftnConvertTo180(taaArmAnglesOrig.sngShoulder - sngAngleAdjustment), sngShoulderAngleBest, ftnConvertTo180(taaArmAnglesOrig.sngElbow), sngElbowAngleBest)

            If ftnFindBetterAngles Then
                ' The winning shoulder and forearm angles are applied with the wrist angles
                ' following the forearm, and the coordinates are rebuilt to match.
                taaArmAngles.sngShoulder = sngShoulderAngleBest : taaArmAngles.sngElbow = sngElbowAngleBest : taaArmAngles.sngWrist = sngElbowAngleBest : taaArmAngles.sngWristRotate = sngElbowAngleBest
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
                If booldebugArm Then frmDebug.subWriteLogs(" ftnFindBetterAngles: BETTER taaArmAngles = " & taaArmAngles.sngShoulder & ", " & taaArmAngles.sngElbow)
            End If
            ' If the winner fails the full validity test, or no candidate improved, the starting
            ' angles and their coordinates are put back, so the caller's state is never left
            ' worse.
            If Not ftnValidKinematics(taaArmAngles) Or Not ftnFindBetterAngles Then taaArmAngles = taaArmAnglesOrig : tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
        Catch Excpt As Exception
            taaArmAngles = taaArmAnglesOrig : tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles) : ftnFindBetterAngles = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnFindBetterAngles " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Scores one candidate pair. It starts from the shared taaArmAngles, which is harmless because
    ''' only the shoulder, forearm and wrist angles affect the coordinates, and all three are set
    ''' here. An invalid candidate returns False without touching the best values. A valid one that
    ''' is strictly closer than the best so far updates all three ByRef values and returns True.
    ''' </summary>
    Function ftnTryDifferentAngles(ByRef sngBestErrorDistance As Single, tpcGripperTarget As typePointCoordinate, sngShoulderAngle As Single, ByRef sngBestShoulderAngle As Single, sngElbowAngle As Single, ByRef sngBestElbowAngle As Single) As Boolean
        Try
            Dim sngEuclidianDistanceError As Single, taaArmAngles As typeArmAngles, tjcJointCoordinates As typeJointCoordinate
            ftnTryDifferentAngles = False
            taaArmAngles = Me.taaArmAngles
            taaArmAngles.sngShoulder = sngShoulderAngle
            taaArmAngles.sngElbow = sngElbowAngle
            taaArmAngles.sngWrist = taaArmAngles.sngElbow : taaArmAngles.sngWristRotate = taaArmAngles.sngElbow
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            If booldebugArm Then
                frmDebug.subWriteLogs("    =====  ftnTryDifferentAngles: taaArmAnglesDesired >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>> " & taaArmAngles.sngShoulder & ", " & taaArmAngles.sngElbow)
                frmDebug.subWriteLogs("    =====  ftnTryDifferentAngles:tpcGripperEnd =  " & tjcJointCoordinates.tpcGripperEnd.X & ", " & tjcJointCoordinates.tpcGripperEnd.Y & ", " & tjcJointCoordinates.tpcGripperEnd.Z)
            End If
            If ftnValidDesiredKinematics(taaArmAngles.sngWrist, taaArmAngles.sngShoulder) Then
                sngEuclidianDistanceError = ftnDistanceBetweenPoints(tpcGripperTarget, tjcJointCoordinates.tpcGripperEnd)
                If sngEuclidianDistanceError < sngBestErrorDistance Then
                    If booldebugArm Then frmDebug.subWriteLogs("    =====  ftnTryDifferentAngles:========================= WINNER! " & sngEuclidianDistanceError)
                    sngBestShoulderAngle = taaArmAngles.sngShoulder : sngBestElbowAngle = taaArmAngles.sngElbow : sngBestErrorDistance = sngEuclidianDistanceError
                    ftnTryDifferentAngles = True
                    Exit Function
                Else
                    If booldebugArm Then frmDebug.subWriteLogs("    =====  ftnTryDifferentAngles:===================  " & sngEuclidianDistanceError)
                End If
            Else
                If booldebugArm Then frmDebug.subWriteLogs("    =====  ftnTryDifferentAngles:====Not Valid ")
                Exit Function
            End If
        Catch Excpt As Exception
            ftnTryDifferentAngles = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnTryDifferentAngles " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Coarser steps while far from the target: an error above 100 gives 7 degrees, above 30 gives
    ''' 3, and anything else gives 2. For example, an error of exactly 100 gives 3, and exactly 30
    ''' gives 2.
    ''' </summary>
    Function ftnAngleAdjustment(sngError As Single) As Single
        On Error Resume Next
        If sngError > 100 Then ftnAngleAdjustment = 7 : Exit Function
        If sngError > 30 Then ftnAngleAdjustment = 3 : Exit Function
        ftnAngleAdjustment = 2
    End Function

    ''' <summary>
    ''' Tests whether the given shoulder angle, with the forearm, wrist and wrist rotate all at the
    ''' desired gripper angle, passes ftnValidKinematics. The other fields come from the shared
    ''' angles. An exception gives False.
    ''' </summary>
    Function ftnValidDesiredKinematics(sngGripperAngleDesired As Single, sngShoulderAngle As Single) As Boolean
        Dim taaArmAnglesDesired As typeArmAngles
        Try
            ftnValidDesiredKinematics = False
            taaArmAnglesDesired = taaArmAngles
            taaArmAnglesDesired.sngShoulder = sngShoulderAngle
            taaArmAnglesDesired.sngElbow = sngGripperAngleDesired : taaArmAnglesDesired.sngWrist = sngGripperAngleDesired : taaArmAnglesDesired.sngWristRotate = sngGripperAngleDesired
            ftnValidDesiredKinematics = ftnValidKinematics(taaArmAnglesDesired)

        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnValidDesiredKinematics " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' All limits must hold. The shoulder must be strictly between -70 and 125, and the forearm
    ''' strictly between -125 and 125. The elbow point must not be at X &lt; 0 with Z &lt; 100, and
    ''' the gripper end must not be at X &lt; 0 with Z &lt; 300. The gripper end must also not be
    ''' below Z -330. For example, shoulder 0 and forearm 0 pass, with the gripper end at (350,
    ''' -22), while a shoulder of -70 fails.
    ''' </summary>
    Function ftnValidKinematics(ByVal taaArmAngles As typeArmAngles) As Boolean
        Try
            Dim tjcJointCoordinates As typeJointCoordinate
            ftnValidKinematics = True
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            If taaArmAngles.sngShoulder >= maxJointAngle Or taaArmAngles.sngShoulder <= -70 Then ftnValidKinematics = False
            If taaArmAngles.sngElbow >= maxJointAngle Or taaArmAngles.sngElbow <= -maxJointAngle Then ftnValidKinematics = False
            If tjcJointCoordinates.tpcElbow.X < 0 And tjcJointCoordinates.tpcElbow.Z < 100 Then ftnValidKinematics = False
            If tjcJointCoordinates.tpcGripperEnd.X < 0 And tjcJointCoordinates.tpcGripperEnd.Z < 300 Then ftnValidKinematics = False
            If tjcJointCoordinates.tpcGripperEnd.Z < -330 Then ftnValidKinematics = False
            If booldebugArm Then frmDebug.subWriteLogs(" ftnValidKinematics: ftnValidKinematics = " & ftnValidKinematics)
        Catch Excpt As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnValidKinematics " & Excpt.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Steps sngDistance from the origin at an angle measured from +X toward +Z, carrying Y over
    ''' unchanged. For example, 175 at 30 degrees from (0, 0, 0) lands at about X 151.6, Z 87.5, and
    ''' 90 degrees moves straight up in Z.
    ''' </summary>
    Function ftnPointFromPoint(ByVal tpcOrigin As typePointCoordinate, ByVal sngDistance As Single, ByVal sngAngleXZ As Single) As typePointCoordinate
        On Error Resume Next
        ftnPointFromPoint.Y = tpcOrigin.Y
        ftnPointFromPoint.X = tpcOrigin.X + sngDistance * Math.Cos(ftnDegreeToRadian(sngAngleXZ))
        ftnPointFromPoint.Z = tpcOrigin.Z + sngDistance * Math.Sin(ftnDegreeToRadian(sngAngleXZ))
    End Function

    ''' <summary>
    ''' Straight-line distance in three dimensions. For example, (0, 0, 0) to (3, 0, 4) is 5.
    ''' </summary>
    Function ftnDistanceBetweenPoints(tpcCoordinate1 As typePointCoordinate, tpcCoordinate2 As typePointCoordinate) As Single
        On Error Resume Next
        ftnDistanceBetweenPoints = Math.Sqrt((tpcCoordinate2.X - tpcCoordinate1.X) ^ 2 + (tpcCoordinate2.Y - tpcCoordinate1.Y) ^ 2 + (tpcCoordinate2.Z - tpcCoordinate1.Z) ^ 2)
    End Function

    ''' <summary>
    ''' Exact match on all three axes, with no tolerance. The result is a Single, so True is stored
    ''' as -1 and False as 0, which the Not in ftnFindBetterAnglesTop's loop test still treats as a
    ''' flag.
    ''' </summary>
    Function ftnPointsAreSame(tpcCoordinate1 As typePointCoordinate, tpcCoordinate2 As typePointCoordinate) As Single
        On Error Resume Next
        ftnPointsAreSame = (tpcCoordinate2.X = tpcCoordinate1.X And tpcCoordinate2.Y = tpcCoordinate1.Y And tpcCoordinate2.Z = tpcCoordinate1.Z)
    End Function

End Class
End Namespace
