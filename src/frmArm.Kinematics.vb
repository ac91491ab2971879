Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Math

Namespace TorreRio
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Angles are in degrees. sngShoulder and sngElbow are absolute directions, not relative bends.
    ''' </summary>
    Structure typeArmAngles
        Dim sngBaseYX As Single     'angle of rotation around Z axis
        Dim sngBaseXZ As Single     'angle of rotation around Y axis
        Dim sngShoulder As Single
        Dim sngElbow As Single
        Dim sngWrist As Single
        Dim sngWristRotate As Single
        Dim sngGripperOpening As Single
    End Structure


    Structure typeArmObject
        Dim strName As String
        Dim tmcLocation As typeMapCoordinate          'Map coordinates of object
        Dim intObjectHeight As Integer          'Height in mm (above floorboards)
        Dim intOrientation As Integer           'Angle of orientation as measured from Kinect-person-person-down-back-up
        Dim intRotation As Integer              'Angle of rotation from original orientation (as rotated by familiar object)
        Dim intGripOffset_mm As Integer         'Offset from object's center point to where a person can grasp the object (mm)
        Dim intGripOffsetY_mm As Integer        'Offset from object's center point to where a person can grasp the object (mm)
        Dim intGripOffsetX_mm As Integer        'Offset from object's center point to where a person can grasp the object (mm)
    End Structure

    Structure typePointCoordinate
        Dim X As Integer
        Dim Y As Integer
        Dim Z As Integer
    End Structure

    Structure typeJointCoordinate
        Dim tpcShoulderBase As typePointCoordinate
        Dim tpcShoulder As typePointCoordinate
        Dim tpcElbow As typePointCoordinate
        Dim tpcWrist As typePointCoordinate
        Dim tpcWristRotateB4Offset As typePointCoordinate
        Dim tpcWristRotate As typePointCoordinate
        Dim tpcGripperEnd As typePointCoordinate
        Dim tpcCamera As typePointCoordinate
    End Structure

    Public Delegate Function DelegateAimCamera(tpcAimPoint As typePointCoordinate, sngDistanceFromPoint_mm As Single) As Boolean
    Public Delegate Sub DelegateArmExit()
    Public Delegate Sub DelegateArmLoad(ByRef boolGetArmAccess As Boolean)
    Public Delegate Sub DelegateCloseGripper()
    Public Delegate Sub DelegateDeliverObject(intObjectNumber As Integer)
    Public Delegate Sub DelegateDeliverfromFridge(intObjectNumber As Integer)
    Public Delegate Sub DelegateDrawArm()
    Public Delegate Sub DelegateDrawArmVector(tpcStartCoordinate As typePointCoordinate, tpcEndCoordinate As typePointCoordinate, intArmSegment As Integer, boolError As Boolean)
    Public Delegate Sub DelegateDrawSmallCircle(tpcCoordinate As typePointCoordinate, boolBlue As Boolean)
    Public Delegate Function DelegateDriveToAndPullObject(intObjectNumber As Integer) As Boolean
    Public Delegate Function DelegateGetObject(intObjectNumber As Integer) As Boolean
    Public Delegate Sub DelegateHome(boolSetGripperToOpen As Boolean)
    Public Delegate Sub DelegateMoveArm(ByRef taaDesiredArmAngles As typeArmAngles, ByRef intIterations As Integer)
    Public Delegate Sub DelegateOpenGripper()
    Public Delegate Function DelegatePlaceGripperAtPoint(tpcTarget As typePointCoordinate, ByRef intIterations As Integer) As Boolean
    Public Delegate Function DelegatePullObject(intObjectNumber As Integer) As Boolean
    Public Delegate Sub DelegateUpdateObjectLocation(tmcLocation As typeMapCoordinate)


    ' Write Degree to dynamixel 
    ' Return false if no connect
    ' We adjust the degree to this arm's servos.


    ''' <summary>
    ''' Set the wrist rotate angle for the Gripper, after first verifying that the angle does not cause the Arm to bump into something.
    ''' </summary>
    Public Function ftnSetWristRotateAngle(sngAngle As Single) As Boolean

        Try

            sngAngle = ftnJointAngleVerify(sngAngle)

            taaArmAngles.sngWristRotate = sngAngle

            ' The recorded wrist-rotate angle is kept within -115..115 degrees after
            ' ftnJointAngleVerify.
            taaArmAngles.sngWristRotate = Math.Max(sngAngle, -115)
            taaArmAngles.sngWristRotate = Math.Min(taaArmAngles.sngWristRotate, 115)

            Dim intPositionWrist As Integer = ftnDegreeToPosition(sngAngle)
            ' Servo 7 is the gripper, as in ftnSetGripperAngle. Its present position decides
            ' whether the wrist turns with the gripper or without it.
            Dim sngPresentGripperPosition As Single = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
            If ftnGripperGraspingObject(sngPresentGripperPosition) Then
                'If the Gripper grasping an object then ...
                'Move the Gripper along with the wristRotate    
                ftnSetWristRotateAngle = ftnSetDynamixelPosition(6, intPositionWrist)
            Else
                'Spin the wristRotate Dynamixel WITHOUT moving the Gripper, by:
                'Remove all torque to the Dynamixel and then command it to its new position
                UnSafeNativeMethods.dxl_write_word(6, 32, 1023)  'Set to max torque value
                ' Address 32 is set to 1023 only for this move and back to 50 afterwards, so keep
                ' the three writes in this order.
                ftnSetWristRotateAngle = ftnSetDynamixelPosition(6, intPositionWrist)  'Move to desired angle
                'Restore the torque limit to the wristRotate Dynamixel
                UnSafeNativeMethods.dxl_write_word(6, 32, 50) 'Restore old torque value
            End If

            'Handle special situation when in SimulatedMovement mode
            If boolSimulatedMovement Then
                taaArmAngles.sngWristRotate = sngAngle
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnSetWristRotateAngle :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Set the gripper angle.  Degrees specifies Gripper opening (0 degrees = fully closed, to 140+ degrees = open).
    ''' </summary>
    Public Function ftnSetGripperAngle(ByRef sngAngle As Single) As Boolean

        Try
            ' The angle is cached before the servo is driven, so the cache holds the command even
            ' if the move fails.
            taaArmAngles.sngGripperOpening = sngAngle
            Return ftnSetDynamixelPosition(7, ftnDegreeToPosition(sngAngle))

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnSetGripperAngle :  " & ex.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Set a single Dynamixel on the Arm to a specified position.
    ''' </summary>
    Public Function ftnSetDynamixelPosition(intServoID As Short, ByRef intPosition As Short) As Boolean


        'If the Virtual movemement focus from outside this function
        'Else: Physical Movement
        Try
            ' Starting at True makes the simulated branch report success; the physical branch
            ' overwrites it from the servo status.
            ftnSetDynamixelPosition = True

            ' In simulation nothing is sent or clamped and no move time is recorded; the call
            ' waits 50 ms and reports success.
            If boolSimulatedMovement Then
                subWait_ms(50)

            Else                                        'actual movement

                ' Positions are clamped to 0..1023. Because intPosition is ByRef, a variable
                ' argument gets the clamped value back.
                If intPosition > 1023 Then intPosition = 1023
                If intPosition < 0 Then intPosition = 0
                UnSafeNativeMethods.dxl_write_word(intServoID, 30, intPosition)
                ' timeJointMove is indexed by servo ID, so it must be allocated with room for
                ' every ID passed here before the first physical move.
                timeJointMove(intServoID) = Now
                ' And (not AndAlso) means all three status reads run. The move counts as
                ' successful only if the communication result is 1 and neither the overload nor
                ' the overheat bit is reported.
                ftnSetDynamixelPosition = UnSafeNativeMethods.dxl_get_result() = 1 And Not (UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERLOAD) = 1) And
                    Not (UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERHEAT) = 1)

                If Not ftnSetDynamixelPosition Then
                    frmDebug.subWriteLogs(" ftnSetDynamixelPosition Fail : dxl_get_result() =  " & UnSafeNativeMethods.dxl_get_result() & "  / dynamixel.dxl_get_rxpacket_error(dynamixel.ERRBIT_OVERLOAD) = " & UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERLOAD) & " dynamixel.dxl_get_rxpacket_error(dynamixel.ERRBIT_OVERHEAT) = " & CStr(UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERHEAT)))
                    subHighlightDynamixelError(intServoID)

                    ' The torque limit is raised back to 1023 for any failure except a reported
                    ' overheat.
                    If UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERHEAT) <> 1 Then
                        UnSafeNativeMethods.dxl_write_word(intServoID, constTorqueLimit, 1023)   'Reinsert torque for moving
                    End If
                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnSetDynamixelPosition :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' highlightDynamixelError
    ''' Function used to SHOW error condition on visual display
    ''' </summary>
    Public Sub subHighlightDynamixelError(intServo As Integer)

        Try

            ' Servo pairs share a drawn segment: 2 and 3 the upper arm, 4 and 5 the forearm. 7 and
            ' 9 both draw wrist to gripper end, with different segment numbers. Unlisted IDs draw
            ' nothing but are still logged. Positions come from the last pose stored in
            ' tjcJointCoordinates.
            Select Case intServo
                Case 2
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, True)
                Case 3
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, True)
                Case 4
                    subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotate, 3, True)
                Case 5
                    subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotate, 3, True)
                Case 6
                    subDrawArmVector(tjcJointCoordinates.tpcWristRotate, tjcJointCoordinates.tpcWrist, 4, True)
                Case 7
                    subDrawArmVector(tjcJointCoordinates.tpcWrist, tjcJointCoordinates.tpcGripperEnd, 6, True)
                Case 8
                    subDrawArmVector(tjcJointCoordinates.tpcShoulderBase, tjcJointCoordinates.tpcShoulder, 2, True)
                Case 9
                    subDrawArmVector(tjcJointCoordinates.tpcWrist, tjcJointCoordinates.tpcGripperEnd, 5, True)
            End Select
            frmDebug.subWriteLogs(" subHighlightDynamixelError:  intServo =  " & intServo)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subHighlightDynamixelError :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Return the angles at each joint of the arm.
    ''' </summary>
    ''' 
    Public Function ftnGetArmAngles(ByRef boolGetArmAccess As Boolean) As typeArmAngles
        Try

            ' When the arm is disconnected or simulated, the cached shared angles are returned.
            ' They are only as current as the last setter that stored them.
            If Not boolArmConnected Or boolSimulatedMovement Then
                ftnGetArmAngles = taaArmAngles
            Else
                'If access to the arm has not already been taken, then get access
                If boolGetArmAccess Then subGetArmAccess("ftnGetArmAngles")

                Dim sngHiPresentDegree As Single
                Dim sngLoPresentDegree As Single

                sngHiPresentDegree = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(3, constPresentPosition))
                sngLoPresentDegree = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(2, constPresentPosition))
                ' Two servos (IDs 2 and 3) are read for the shoulder, and the joint angle is half
                ' their difference. For example, 30 degrees on servo 3 and -30 on servo 2 give a
                ' shoulder angle of 30.
                ftnGetArmAngles.sngShoulder = (sngHiPresentDegree - sngLoPresentDegree) / 2

                'Because the constPresentPosition is relative to an optical disc, it automatically has 360 degree "wrap-around".  However, it is important here to add values that are already converted to degrees, and then to
                'convert the sum to the range +/- 180 degrees.  (We could NOT simply add the two constPresentPositions, because if both their values were close to 1024, the sum would be beyond the range of 0-1024.)
                Dim sngSum As Single = ftnGetArmAngles.sngShoulder + (ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(4, constPresentPosition)) - ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(5, constPresentPosition))) / 2
                ftnGetArmAngles.sngElbow = ftnConvertTo180(sngSum)

                ftnGetArmAngles.sngWristRotate = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(6, constPresentPosition))
                ftnGetArmAngles.sngWrist = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(6, constPresentPosition))
                ftnGetArmAngles.sngGripperOpening = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))

                ftnGetArmAngles = ftnArmAnglesCorrectedForDeflection(ftnGetArmAngles)

                ' Access is released only if it was taken above. A caller passing False keeps
                ' ownership of the arm access.
                If boolGetArmAccess Then subReleaseArmAccess()
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetArmAngles :  " & ex.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Return the x,y,z coordinates of all of the joints, based on specified arm angles
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ftnForwardKinematicsCoordinates(taaArmAnglesLocal As typeArmAngles) As typeJointCoordinate

        Try
            ' The shoulder base sits at X = 0, and sngBaseYX and sngBaseXZ are not read here.
            ftnForwardKinematicsCoordinates.tpcShoulderBase = ftnConvertToTPC(0, intShoulderBaseY_mm, intShoulderBaseZ_mm)

            'Forward kinematics according to http://www.cs.cmu.edu/~15112/notes/w04s09.pdf.  This calculates GripperEnd based on sngShoulder and sngElbow angles.
            ftnForwardKinematicsCoordinates.tpcShoulder = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcShoulderBase, 0, 0, 0)
            ftnForwardKinematicsCoordinates.tpcElbow = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcShoulder, 175, taaArmAnglesLocal.sngShoulder, 0)
            ' The forearm uses sngElbow on its own, not shoulder plus elbow, because sngElbow is
            ' already an absolute direction. ftnValidKinematics subtracts the shoulder angle to
            ' recover the bend.
            ftnForwardKinematicsCoordinates.tpcWristRotateB4Offset = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcElbow, 67, taaArmAnglesLocal.sngElbow, 0) 'As described in /images/SV01_Arm_Measurements.pdf
            ' A 30 mm offset at right angles to the forearm (elbow - 90) places the wrist-rotate
            ' joint beside the forearm line.
            ftnForwardKinematicsCoordinates.tpcWristRotate = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWristRotateB4Offset, 30, ftnConvertTo180(taaArmAnglesLocal.sngElbow - 90), 0)
            ftnForwardKinematicsCoordinates.tpcWrist = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWristRotate, 0, taaArmAnglesLocal.sngElbow, 0) 'Wrist is same point as wristRotate
            ftnForwardKinematicsCoordinates.tpcGripperEnd = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWrist, 140, taaArmAnglesLocal.sngElbow, 0)  '//mm from end of gripper to object's distal end.  Changed to 140 to accommodate scan gun.
            ftnForwardKinematicsCoordinates.tpcCamera = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcWristRotate, intCameraY_mm, taaArmAnglesLocal.sngElbow, 0)
            ' The Z offset is taken from the point the Y offset reached, at right angles to the forearm.
            ftnForwardKinematicsCoordinates.tpcCamera = ftnPointFromPoint(ftnForwardKinematicsCoordinates.tpcCamera, intCameraZ_mm, taaArmAnglesLocal.sngElbow + 90, 0)


        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnForwardKinematicsCoordinates :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Return TRUE if the specified armAngles position is physically possible.
    ''' </summary>
    ''' <remarks>When passed the current arm position, the result will always be valid, because having already gotten there,
    '''   it is clearly a physically possible position.
    ''' </remarks>
    Public Function ftnValidKinematics(taaArmAnglesLocal As typeArmAngles) As Boolean

        Try
            ' The result starts True; each failed check sets it False and returns at once.
            ftnValidKinematics = True

            'The arm cannot get the Gripper below the base of the Shoulder dynamixel.

            Dim sngArmElbowBeyond180 As Single 'Need to measure the elbow angle ccw from the back end of the Shoulder, compared to the Shoulder servo angleX
            ' For example, elbow 150 and shoulder -60 give 210, which wraps to -150 and fails the
            ' ±104 limit below.
            sngArmElbowBeyond180 = ftnConvertTo180(taaArmAnglesLocal.sngElbow - taaArmAnglesLocal.sngShoulder)

            Dim tjcJointCoorinate As typeJointCoordinate
            tjcJointCoorinate = ftnForwardKinematicsCoordinates(taaArmAnglesLocal)
            ' The shoulder must stay within -75..110 degrees, and the bend between forearm and
            ' upper arm within ±104.
            If taaArmAnglesLocal.sngShoulder > 110 Or taaArmAnglesLocal.sngShoulder < -75 Then
                ftnValidKinematics = False
                Exit Function
            ElseIf sngArmElbowBeyond180 > 104 Or sngArmElbowBeyond180 < -104 Then
                ftnValidKinematics = False
                Exit Function
            End If

            With tjcJointCoorinate
                'The arm cannot get the Gripper below the base of the Shoulder dynamixel.
                'The arm cannot get the Elbow below the base of the Shoulder dynamixel: 
                '   i.e. If Elbow is Down (y<0) then the Elbow must also be higher than the shoulder (z>intShoulderBaseZ_mm).
                '   And, the Elbow is allowed to be anywhere in the Up (z>intShoulderBaseZ_mm) semicircle or any angle to the side (y>0).
                If .tpcElbow.Y < 0 And .tpcElbow.Z < intShoulderBaseZ_mm Then
                    ftnValidKinematics = False
                    Exit Function
                ElseIf .tpcGripperEnd.Y < 0 And .tpcGripperEnd.Z < intShoulderBaseZ_mm Then
                    ftnValidKinematics = False
                    Exit Function
                    'The arm generally cannot get the Gripper below ground level.
                ElseIf .tpcGripperEnd.Z < 0 Then
                    ftnValidKinematics = False
                    Exit Function
                End If
            End With


        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnValidKinematics :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' LOW Level function to move the Arm so that the CENTER POINT of the Gripper End is at the SPECIFIED POINT.
    ''' 
    ''' This uses spherical kinematics to calculate the angles necessary to place the center of the Gripper End at the specified point.
    ''' </summary>
    Public Function ftnPlaceGripperAtPoint(tpcTarget As typePointCoordinate, ByRef intIterations As Integer) As Boolean

        Dim frmDelegate As frmArm.DelegatePlaceGripperAtPoint
        Dim boolCanPlace As Boolean
        Dim taaArmAnglesNew As typeArmAngles

        Try
            ' From another thread, the call is re-run on the UI thread through Invoke, because
            ' this method draws on the form.
            If InvokeRequired Then
                frmDelegate = New DelegatePlaceGripperAtPoint(AddressOf ftnPlaceGripperAtPoint)
                Dim objArguments() As Object = New Object() {tpcTarget, intIterations}
                ftnPlaceGripperAtPoint = CBool(Invoke(frmDelegate, objArguments))
                intIterations = CInt(objArguments(1))
            Else
                ftnPlaceGripperAtPoint = False

                subDrawSmallCircleArm(tpcTarget, False)

                ' When boolStop is set, nothing is computed or sent and the method returns False.
                ' The circle redraw and actual-position read below still run.
                If Not boolStop Then
                    frmDebug.subWriteLogs(" ==========================  ftnPlaceGripperAtPoint : (x,y,z) = " & tpcTarget.X & ", " & tpcTarget.Y & ", " & tpcTarget.Z)
                    taaArmAnglesNew = ftnAnglesToPlaceGripperAtPoint(tpcTarget, boolCanPlace)

                    ' And (not AndAlso) runs ftnValidKinematics even when boolCanPlace is False;
                    ' either one failing blocks the move.
                    If ftnValidKinematics(taaArmAnglesNew) And boolCanPlace Then

                        subMoveArmToNewAngles(taaArmAnglesNew, intIterations)
                        ftnPlaceGripperAtPoint = True

                    Else
                        ftnPlaceGripperAtPoint = False
                        subSpeak("play phrase fail")
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ======================  Failed to place Gripper at point(x,y,z) = " & tpcTarget.X & ", " & tpcTarget.Y & ", " & tpcTarget.Z)

                    End If
                End If
                subDrawSmallCircleArm(tpcTarget, False)

                'Get the actual location of the gripperEnd
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(ftnGetArmAngles(True))

                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnPlaceGripperAtPoint :  Actual tpcGripperEnd(x,y,z) " &
                                                            tjcJointCoordinates.tpcGripperEnd.X & ", " &
                                                            tjcJointCoordinates.tpcGripperEnd.Y & ", " &
                                                            tjcJointCoordinates.tpcGripperEnd.Z)
                End If
            End If

        Catch ex As Exception
            subSpeak("play phrase Beep")
            frmDebug.subWriteLogs(" EXCEPTION in ftnPlaceGripperAtPoint :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Calculate the angles necessary to place the Gripper "fingers" on opposite sides of the SPECIFIED POINT.
    ''' </summary>
    Public Function ftnAnglesToPlaceGripperAtPoint(tpcTarget As typePointCoordinate, ByRef boolCanPlace As Boolean) As typeArmAngles
        'Level 2 function

        Dim taaResult As typeArmAngles
        Dim tjcJointCoordinate As typeJointCoordinate           'Joint coordinates with gripper horizontal

        Dim sngDistanceShoulderToTarget_mm As Single            'Distance from shoulder to target
        Dim sngDistanceWrist_mm As Single                       'Distance between the Elbow and the GripperEnd

        ' Shoulder and elbow are zeroed below so the reference geometry (elbow-to-gripper length
        ' and tilt) does not depend on where the arm is now. Wrist, wrist rotate and gripper keep
        ' the current reading.
        Try
            '1. Get the arm's current angles
            taaResult = ftnGetArmAngles(True)

            '2. DON'T use the current position
            taaResult.sngShoulder = 0
            taaResult.sngElbow = 0

            '3. Get the HORIZONTAL coordinate angles from taaResult'

            tjcJointCoordinate = ftnForwardKinematicsCoordinates(taaResult)

            sngDistanceShoulderToTarget_mm = ftnDistanceBetweenPoints_mm(tjcJointCoordinate.tpcShoulderBase, tpcTarget)


            'Distance between the Elbow and the GripperEnd
            sngDistanceWrist_mm = ftnDistanceBetweenPoints_mm(tjcJointCoordinate.tpcElbow, tjcJointCoordinate.tpcGripperEnd)
            ' constArmLength_mm (175 + 67 + 140) is the reach used in ftnForwardKinematicsCoordinates,
            ' without the 30 mm side offset. A target nearer the shoulder than the forearm's reach
            ' less the 175 mm upper arm closes no triangle below (its angles would not be numbers).
            If sngDistanceShoulderToTarget_mm <= constArmLength_mm And sngDistanceShoulderToTarget_mm >= sngDistanceWrist_mm - constShoulderToElbow Then

                '6. Calculate the base_rotation angle.  This represents a right-angle triangle with its apex at the Shoulder Joint (intShoulderBaseY_mm, intShoulderBaseZ_mm).
                'Measure the angle between a) the perpendicular from level rod that passes through the base at intBaseY_mm
                Dim sngBaseOffset As Single
                ' This is the direction from the shoulder base to the target in the Y-Z plane,
                ' measured from +Y and brought into -180..180 by the quadrant shift below. The
                ' 0.001 floor avoids dividing by zero when the target is straight above or below.
                ' Example: 100 mm behind and 100 mm above gives atan(1) = 45, shifted to 135; 100
                ' mm behind and 100 mm below gives -45, shifted to -135.
                sngBaseOffset = System.Math.Atan((tpcTarget.Z - tjcJointCoordinate.tpcShoulderBase.Z) / System.Math.Max(System.Math.Abs(tjcJointCoordinate.tpcShoulderBase.Y - tpcTarget.Y), 0.001)) * 57.29578

                'Shift the Angle depending on which quadrant the Gripper is to be found.
                If tjcJointCoordinate.tpcShoulderBase.Y > tpcTarget.Y And sngBaseOffset >= 0 Then
                    sngBaseOffset += 90
                ElseIf tjcJointCoordinate.tpcShoulderBase.Y > tpcTarget.Y Then
                    sngBaseOffset -= 90
                End If

                'Measure the angle between the level rod and a line from the Elbow to the GripperEnd.
                Dim sngGripperOffset As Single
                ' The quadrant handling matches sngBaseOffset, but Z is taken as elbow minus
                ' gripper end, so the sign is reversed relative to that angle.
                sngGripperOffset = System.Math.Atan((tjcJointCoordinate.tpcElbow.Z - tjcJointCoordinate.tpcGripperEnd.Z) / System.Math.Max(System.Math.Abs(tjcJointCoordinate.tpcElbow.Y - tjcJointCoordinate.tpcGripperEnd.Y), 0.001)) * 57.29578

                If tjcJointCoordinate.tpcElbow.Y > tjcJointCoordinate.tpcGripperEnd.Y And sngGripperOffset >= 0 Then
                    sngGripperOffset += 90
                ElseIf tjcJointCoordinate.tpcElbow.Y > tjcJointCoordinate.tpcGripperEnd.Y Then
                    sngGripperOffset -= 90
                End If

                'Use the 'spherical coordinates' approach
                'http://en.wikipedia.org/wiki/Spherical_coordinate_system
                'http://www.cs.cmu.edu/~15112/notes/w04s09.pdf

                '7. Find the Shoulder Angle by looking in the triangle subtended between: a) The Shoulder Joint & the Elbow joint b) Shoulder Joint & the Target c) Elbow & the Target
                taaResult.sngShoulder = Math.Acos(((175 ^ 2) + (sngDistanceShoulderToTarget_mm ^ 2) - (sngDistanceWrist_mm ^ 2)) / (350 * sngDistanceShoulderToTarget_mm)) * 57.29578
                '8. Add in the error due to the up down angle of the shoulderBase
                taaResult.sngShoulder = ftnConvertTo180(taaResult.sngShoulder + sngBaseOffset)

                '9. Find the Elbow Angle by looking in triangle between: a) The Shoulder Joint & the Elbow joint b) the rod length between the Shoulder and the Shoulder Base.
                taaResult.sngElbow = Math.Acos(((sngDistanceWrist_mm ^ 2) + (30625) - (sngDistanceShoulderToTarget_mm ^ 2)) / (2 * sngDistanceWrist_mm * 175)) * 57.29578
                '10. Add in the error due to the up down angle of the shoulderBase
                'sngGripperOffset will be -90 when the Gripper is pointing up and 0 when the gripper is pointing horizontally.
                taaResult.sngElbow = ftnConvertTo180(taaResult.sngShoulder - 180 + taaResult.sngElbow + sngGripperOffset)

                taaResult.sngWrist = taaResult.sngWrist
                taaResult.sngWristRotate = taaResult.sngWristRotate

                boolCanPlace = True
            Else    'Too far away to place
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ====================== ftnAnglesToPlaceGripperAtPoint: Distance too great for Gripper at point(x,y,z) = " & tpcTarget.X & ", " & tpcTarget.Y & ", " & tpcTarget.Z)
                subSpeak("play phrase fail")
                ' When the target is out of reach, the current angles are returned with
                ' boolCanPlace False.
                taaResult = ftnGetArmAngles(True)
                boolCanPlace = False
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnAnglesToPlaceGripperAtPoint :  " & ex.ToString)
        End Try

        Return taaResult

    End Function

    ''' <summary>
    ''' LOW Level function to move the Arm so that the CAMERA is pointed at the SPECIFIED POINT.
    ''' 
    ''' Once the Camera is facing a distance away {sngDistanceFromPoint_mm} from the specified  point {tpcAimPoint}, the Gripper is not pointed directly at this specified point.
    ''' </summary>
    Public Function ftnAimCameraAtPoint(tpcAimPoint As typePointCoordinate, sngDistanceFromPoint_mm As Single) As Boolean

        Dim frmDelegate As frmArm.DelegateAimCamera
        Dim taaArmAnglesNew As typeArmAngles


        Try
            If InvokeRequired Then
                frmDelegate = New DelegateAimCamera(AddressOf ftnAimCameraAtPoint)
                ftnAimCameraAtPoint = CBool(Invoke(frmDelegate, New Object() {tpcAimPoint, sngDistanceFromPoint_mm}))
            Else
                ftnAimCameraAtPoint = False


                '1. Blink circle
                subDrawSmallCircleArm(tpcAimPoint, False)

                taaArmAnglesNew = ftnAnglesToAimCameraAtPoint(tpcAimPoint, sngDistanceFromPoint_mm)

                'Return whether the new angles are physically possible.
                ftnAimCameraAtPoint = ftnValidKinematics(taaArmAnglesNew)

                If ftnAimCameraAtPoint Then
                    subMoveArmToNewAngles(taaArmAnglesNew, 1) 'Just do one iteration
                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnAimCameraAtPoint :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Calculate the angles necessary to aim the Camera at the SPECIFIED POINT.
    ''' </summary>
    Public Function ftnAnglesToAimCameraAtPoint(tpcAimPoint As typePointCoordinate) As typeArmAngles

        Dim intBottomShoulderLimit_deg As Integer
        Dim sngForearmAngle_deg As Single

        Try

            ftnAnglesToAimCameraAtPoint = ftnGetArmAngles(True)

            Dim taaArmAnglesTempForFKC As typeArmAngles = ftnAnglesToAimCameraAtPoint
            Dim tjcJointCoordinateTemp As typeJointCoordinate

            'Limit the downward angle of the Forearm when the Shoulder (mode changes at 100 mm from Floorboards)
            If tpcAimPoint.Z < 100 Then intBottomShoulderLimit_deg = -70 Else intBottomShoulderLimit_deg = 0

            ' Points below 100 mm let the sweep go down to -70 degrees; higher points stop at 0.
            taaArmAnglesTempForFKC.sngShoulder = 115
            ' The shoulder is tried from 115 downward in 2-degree steps, and the first valid pose
            ' is returned, so the highest valid shoulder wins. That is 58 tries down to 1 degree,
            ' or 93 down to -69 for low points. If none is valid, the current angles are returned.
            While taaArmAnglesTempForFKC.sngShoulder >= intBottomShoulderLimit_deg  'Cycles through each shoulder angle starting from max and reducing
                tjcJointCoordinateTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTempForFKC)
                ' The 0.001 floor has no Abs here. A point level with or behind the camera in Y
                ' therefore gives an aim near +90 or -90, depending on whether it is above or
                ' below.
                sngForearmAngle_deg = Math.Atan((tpcAimPoint.Z - tjcJointCoordinateTemp.tpcCamera.Z) / Math.Max(tpcAimPoint.Y - tjcJointCoordinateTemp.tpcCamera.Y, 0.001)) * 57.29578
                taaArmAnglesTempForFKC.sngElbow = ftnConvertTo180(sngForearmAngle_deg)

                'This goes to the gripper which is the end of the arm
                tjcJointCoordinateTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTempForFKC)

                If ftnValidKinematics(taaArmAnglesTempForFKC) Then 'Then if valid kinematics
                    ftnAnglesToAimCameraAtPoint.sngElbow = taaArmAnglesTempForFKC.sngElbow
                    ftnAnglesToAimCameraAtPoint.sngShoulder = taaArmAnglesTempForFKC.sngShoulder
                    Exit Function
                End If
                taaArmAnglesTempForFKC.sngShoulder -= 2
            End While


        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnAnglesToAimCameraAtPoint :  " & ex.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Calculate the angles necessary to aim the Camera at the SPECIFIED POINT.
    ''' When sngDistanceFromPoint_mm &lt;&gt; 9999, then the Camera is moved so that tpcAimPoint is {sngDistanceFromPoint_mm} in front of the Gripper. 
    ''' </summary>
    Public Function ftnAnglesToAimCameraAtPoint(tpcAimPoint As typePointCoordinate, sngDistanceFromPoint_mm As Single) As typeArmAngles

        Dim tjcJointCoordinateStartFinish As typeJointCoordinate

        Dim sngShortestDistanceGripperToPoint_mm As Single      'Shortest distance between the Gripper and an object where sngElbow>0 and sngShoulder>0 or sngGripperEnd is 30mm past the Target.

        Dim taaArmAnglesTempForFKC As typeArmAngles
        Dim tjcJointCoordinateTemp As typeJointCoordinate
        Dim sngForearmAngle_deg As Single                       'Elbow angle to aim the Camera at the Object
        Dim intBottomShoulderLimit_deg As Integer
        Dim sngCurentDistanceEndEffectorFromObject_mm As Single

        Try
            ' The single-argument sweep supplies the fallback. With sngDistanceFromPoint_mm = 9999
            ' it is returned unchanged.
            ftnAnglesToAimCameraAtPoint = ftnAnglesToAimCameraAtPoint(tpcAimPoint)

            'Create a variable for the distance between the specified Object and the Gripper End.
            'Initialise to 9999 so that in all cases where NO object is specified, the entire range of shoulder angles are considered.
            If sngDistanceFromPoint_mm <> 9999 Then   'Specify the shortest distance between the Gripper End and the object.  This is ONLY used in calibrating.
                ' Starting at 9999 means the first qualifying pose always wins. If none qualifies,
                ' the single-argument result stays.
                sngShortestDistanceGripperToPoint_mm = 9999

                ' Wrist, gripper and the starting elbow come from the current reading; only
                ' shoulder and elbow are varied.
                taaArmAnglesTempForFKC = ftnGetArmAngles(True)
                'Limit the downward angle of the Forearm when the Shoulder (mode changes at 100 mm from Floorboards)
                If tpcAimPoint.Z < 100 Then intBottomShoulderLimit_deg = -70 Else intBottomShoulderLimit_deg = 0

                taaArmAnglesTempForFKC.sngShoulder = 115
                ' This is the same sweep as the single-argument overload, but every qualifying
                ' pose is scored instead of taking the first.
                While taaArmAnglesTempForFKC.sngShoulder >= intBottomShoulderLimit_deg  'Cycles through each shoulder angle starting from max and reducing
                    tjcJointCoordinateTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTempForFKC)
                    sngForearmAngle_deg = Math.Atan((tpcAimPoint.Z - tjcJointCoordinateTemp.tpcCamera.Z) / Math.Max(tpcAimPoint.Y - tjcJointCoordinateTemp.tpcCamera.Y, 0.001)) * 57.29578
                    taaArmAnglesTempForFKC.sngElbow = ftnConvertTo180(sngForearmAngle_deg)

                    'This goes to the gripper which is the end of the arm
                    tjcJointCoordinateTemp = ftnForwardKinematicsCoordinates(taaArmAnglesTempForFKC)

                    'If tpcAimPoint is above the GripperEnd and in any other orientation and the Gripper and Elbow is higher than the specific point then ....
                    '   In either of these cases, the arm is assumed to be on top or above the object and the WristRotate can handle the difference.
                    '   In this way, there is no need to raise the Arm higher, to lower the Gripper to a difference angle to the specified point.
                    If ftnValidKinematics(taaArmAnglesTempForFKC) AndAlso (tjcJointCoordinateTemp.tpcGripperEnd.Y < tpcAimPoint.Y - sngDistanceFromPoint_mm) AndAlso
                                ((taaArmAnglesTempForFKC.sngElbow >= 0 Or tjcJointCoordinateTemp.tpcGripperEnd.Z > tpcAimPoint.Z + 30 And taaArmAnglesTempForFKC.sngShoulder >= 0 Or tjcJointCoordinateTemp.tpcElbow.Z > tpcAimPoint.Z + 30)) Then

                        sngCurentDistanceEndEffectorFromObject_mm = ftnDistanceBetweenPoints_mm(tjcJointCoordinateTemp.tpcGripperEnd, tpcAimPoint)
                        'Get the DISTANCE between the Gripper and the Object SPECIFICALLY before its AIMED at the Object
                        '   Note: when sngCurentDistanceEndEffectorFromObject_mm = smallest it DOES NOT contain sngDistanceFromPoint_mm.
                        '   Adjust distance based on cos or sin depending if object lower or higher than base of Shoulder.
                        If tpcAimPoint.Z < 100 Then
                            ' 0.017453 converts degrees to radians. Points below Z 100 scale the
                            ' distance by |cos elbow|, others by |sin elbow|. For example, 200 mm
                            ' with the elbow at 60 gives 100 mm for a low point and about 173 mm
                            ' for a high one.
                            sngCurentDistanceEndEffectorFromObject_mm = CSng(sngCurentDistanceEndEffectorFromObject_mm * System.Math.Abs(Math.Cos(taaArmAnglesTempForFKC.sngElbow * 0.017453)))
                        Else
                            sngCurentDistanceEndEffectorFromObject_mm = CSng(sngCurentDistanceEndEffectorFromObject_mm * System.Math.Abs(Math.Sin(taaArmAnglesTempForFKC.sngElbow * 0.017453)))
                        End If

                        ' Only a strictly smaller distance replaces the kept pose, so on a tie the
                        ' first found, the higher shoulder angle, is kept.
                        If sngCurentDistanceEndEffectorFromObject_mm < sngShortestDistanceGripperToPoint_mm Then
                            sngShortestDistanceGripperToPoint_mm = sngCurentDistanceEndEffectorFromObject_mm
                            ftnAnglesToAimCameraAtPoint.sngElbow = taaArmAnglesTempForFKC.sngElbow
                            ftnAnglesToAimCameraAtPoint.sngShoulder = taaArmAnglesTempForFKC.sngShoulder
                        End If
                    End If
                    taaArmAnglesTempForFKC.sngShoulder -= 2
                End While
            End If


            tjcJointCoordinateStartFinish = ftnForwardKinematicsCoordinates(ftnAnglesToAimCameraAtPoint)
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnAnglesToAimCameraAtPoint :  tpcAimPoint(x,y,z) " & tpcAimPoint.X & ", " & tpcAimPoint.Y & ", " & tpcAimPoint.Z)
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnAnglesToAimCameraAtPoint :  tpcGripperEnd(x,y,z) " & tjcJointCoordinateStartFinish.tpcGripperEnd.X & ", " & tjcJointCoordinateStartFinish.tpcGripperEnd.Y & ", " & tjcJointCoordinateStartFinish.tpcGripperEnd.Z)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnAnglesToAimCameraAtPoint :  " & ex.ToString)
        End Try

    End Function

End Class
End Namespace
