' Drives the robot base and arm through picking up or pulling a visually located object.
' ftnMoveBotToPickUpPoint alternates driving forward with re-locating until the object is centred
' and within reach. ftnPickUpObject and ftnLocateAndPull then close in, refine the position with
' the camera, check the object's height and call ftnGraspObject to place and close the gripper.
' ftnPointAndLocate and ftnTurnToObject call each other, so each re-location can trigger a turn
' and each turn a re-location, until the bearing falls inside tolerance or stop or shutdown is
' set. Object coordinates are millimetres in the bot's frame with Y ahead and X sideways, the
' shared pose tbpBotPose is updated in place, and ftnBotFwdDistance takes inches.
Option Strict Off
Option Explicit On
Imports System.Math
Namespace TorreRio
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    '----------------------------------------------------------------------------------------------------------------
    '                                                ARM PARAMETERS
    '----------------------------------------------------------------------------------------------------------------


    '(For wrist rotation purposes, there must be no change in force of grip - ie zero torque limit, and no forward motion)

#Region "Mid Level Functions"

    ' --------------------------------------------------------------------------------
    '
    '   Function: Move Bot to Pick Up Point  
    '
    '--------------------------------------------------------------------------------

    Public Function ftnMoveBotToPickUpPoint(ByVal tpcObject As frmArm.typePointCoordinate, ByVal intObjectNumber As Integer, ByRef boolLocated As Boolean) As frmArm.typePointCoordinate

        ' Moves the base until the object lies within 2° of straight ahead and within the arm's
        ' reach, and returns the latest object coordinate; tbpBotPose and boolLocated are updated
        ' along the way. The first locate runs without the sanity check, and the locates inside
        ' the loop run with it.
        Try
            ' Preloads the result with the input, so an exception before the final assignment
            ' returns the caller's original coordinate rather than a default.
            ftnMoveBotToPickUpPoint = tpcObject

            If boolDebugArm = True Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnMoveBotToPickUpPoint:   START")
            End If

            tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False)
            tbpBotPose = ftnTurnToObject(tbpBotPose, tpcObject, intObjectNumber, boolLocated, True)

            '-------------------------------------------------------------------------------------------
            '               Move Bot as close to the object as is feasible
            '-------------------------------------------------------------------------------------------
            Do While (Abs(Atan(tpcObject.X / tpcObject.Y)) * 57.29578 > 2 Or Not ftnObjectWithinReach(tpcObject, intObjectNumber)) And boolShutDown = False And boolStop = False

                ' Each pass drives closer and then re-locates with the sanity check on. There is
                ' no pass limit: the loop ends when the bearing is within 2° and the object
                ' is in reach, on stop or shutdown, or when no standoff distance can be computed.
                If Single.IsNaN(ftnPickUpDistance_mm(tpcObject, intObjectNumber)) Then
                    ' NaN comes from ftnPickUpDistance_mm taking the square root of a negative
                    ' number, which happens when the grip point lies further above or below the
                    ' shoulder base than the radius it uses.
                    Exit Do
                End If
                tbpBotPose = ftnForwardToObject(tbpBotPose, tpcObject, intObjectNumber, boolLocated)
                ' ftnForwardToObject re-locates only when it actually moved, and without the
                ' sanity check; this locate applies the check before the loop condition is tested
                ' again.
                tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, True)
            Loop

            ftnMoveBotToPickUpPoint = tpcObject
            If boolDebugArm = True Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  =====================ftnMoveBotToPickUpPoint:  tpcObject at " & tpcObject.X & ",  " & tpcObject.Y & ",  " & tpcObject.Z)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnMoveBotToPickUpPoint :  " & ex.ToString)
        End Try
    End Function


    ' --------------------------------------------------------------------------------
    '
    '   Function: Pick Up Object
    '
    '--------------------------------------------------------------------------------

    Public Function ftnPickUpObject(ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer, ByVal boolLocated As Boolean) As Boolean

        ' Approaches, refines and grasps the object, then lifts it and backs away. Returns True
        ' only when the final gripper close reports success, and tpcObject receives the refined
        ' coordinate through ByRef.
        Try
            ftnPickUpObject = False

            If boolStop = False And boolShutDown = False Then

                If boolDebugArm = True Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  =====================ftnPickUpObject:  object at " & tpcObject.X & ",  " & tpcObject.Y & ",  " & tpcObject.Z)
                End If

                '-------------------------------------------------------------------------------------------
                '               Move Bot as close to the object as is feasible
                '-------------------------------------------------------------------------------------------
                boolCollisionDetectionEnable = False

                ' Collision detection was just turned off and stays off until the end of the
                ' function; the exception handler also switches it back on.
                If Not ftnObjectWithinReach(tpcObject, intObjectNumber) Then
                    tbpBotPose = ftnForwardToObject(tbpBotPose, tpcObject, intObjectNumber, boolLocated)
                End If


                ' Re-measures the object with the camera now that the base is close; the height
                ' check and the grasp both use this refined coordinate.
                tpcObject = ftnFineAdjustGripperNearObject(tpcObject, intObjectNumber, boolLocated)

                ' Objects whose Z is 352 mm or more above the shoulder base are rejected without a
                ' grasp attempt. Example: Z 480 with the shoulder base at 150 gives 330, which
                ' passes; Z 520 gives 370 and the function returns False.
                ftnPickUpObject = ((tpcObject.Z - intShoulderBaseZ_mm) < 352)
                If ftnPickUpObject = True Then
                    ftnPickUpObject = ftnGraspObject(tpcObject, intObjectNumber)
                End If

                If ftnPickUpObject = True Then
                    If boolDebugArm = True Then
                        ' Servo 7's present-position register is read only for this log line.
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  " & "Lift up and Move back " & UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
                    End If

                    subLiftUp(75)

                    ' Backs the bot six inches, since ftnBotFwdDistance takes inches and a
                    ' negative value reverses.
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                    ' The result becomes whatever ftnCloseGripper reports after the lift and
                    ' retreat, replacing the earlier grasp result.
                    ftnPickUpObject = ftnCloseGripper()
                End If
            End If
            ' Runs even when stop or shutdown skipped the whole body, so the flag ends True on
            ' every normal return.
            boolCollisionDetectionEnable = True

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnPickUpObject :  " & ex.ToString)
            ftnPickUpObject = False
            boolCollisionDetectionEnable = True
        End Try
    End Function


    ' --------------------------------------------------------------------------------
    '
    '   Function: Locate and Pull
    '
    '--------------------------------------------------------------------------------

    Public Function ftnLocateAndPull(ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer, ByVal boolLocated As Boolean) As Boolean

        Dim strMethodName As String

        ' Same approach, refinement, height check and grasp as ftnPickUpObject, but instead of
        ' lifting it pulls. Joints 4 and 5 get a low torque limit, the bot reverses seven inches
        ' with the gripper closed, and then full torque is restored and the gripper opens to
        ' release the object. The value returned is the gripper close result taken just before
        ' that release.
        Try
            ftnLocateAndPull = False
            If boolStop = False And boolShutDown = False Then

                If boolDebugArm = True Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  ===================== " & "ftnLocateAndPull:  object at " & tpcObject.X & ",  " & tpcObject.Y & ",  " & tpcObject.Z)
                End If


                boolCollisionDetectionEnable = False

                If Not ftnObjectWithinReach(tpcObject, intObjectNumber) Then
                    tbpBotPose = ftnForwardToObject(tbpBotPose, tpcObject, intObjectNumber, boolLocated)
                End If


                tpcObject = ftnFineAdjustGripperNearObject(tpcObject, intObjectNumber, boolLocated)

                ' Same 352 mm limit above the shoulder base as in ftnPickUpObject.
                ftnLocateAndPull = ((tpcObject.Z - intShoulderBaseZ_mm) < 352)
                If ftnLocateAndPull = True Then
                    ftnLocateAndPull = ftnGraspObject(tpcObject, intObjectNumber)
                End If

                If ftnLocateAndPull = True Then
                    strMethodName = "ftnLocateAndPull"
                    subGetArmAccess(strMethodName)
                    ' A torque limit of 10 on servos 4 and 5 caps the force those joints can exert
                    ' while the bot drags the object back.
                    UnSafeNativeMethods.dxl_write_word(4, constTorqueLimit, 10)
                    UnSafeNativeMethods.dxl_write_word(5, constTorqueLimit, 10)
                    subReleaseArmAccess()

                    ftnLocateAndPull = ftnCloseGripper()

                    If boolDebugArm = True Then
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  " & "Move back")
                    End If

                    ' The negative distance reverses the base, pulling the gripped object seven
                    ' inches.
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -7)
                    ' BROADCAST_ID writes the torque limit to every servo on the bus at once,
                    ' returning 4 and 5 to 1023 along with the rest.
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023)
                    ' The return value is taken here, before subOpenGripper lets go of the object.
                    ftnLocateAndPull = ftnCloseGripper()
                    subOpenGripper()
                End If
            End If
            boolCollisionDetectionEnable = True

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnLocateAndPull :  " & ex.ToString)
            ftnLocateAndPull = False
            boolCollisionDetectionEnable = True
        End Try
    End Function


    '--------------------------------------------------------------------------------
    '
    '   Function:  ftnObjectWithinReach
    '
    '--------------------------------------------------------------------------------

    Public Function ftnObjectWithinReach(ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer) As Boolean
        ' Tests the grip point rather than the object centre, by adding the object's three grip
        ' offsets before measuring. Example: if constArmLength_mm were 400, a grip point 385 mm
        ' from the shoulder base gives 395 < 400 and is in reach, while one at 392 mm gives 402
        ' and is not.
        Dim tpcObjectGrip As typePointCoordinate

        Try
            tpcObjectGrip = tpcObject
            With tpcObjectGrip
                .X += taoObjectArray(intObjectNumber).intGripOffsetX_mm
                .Y += taoObjectArray(intObjectNumber).intGripOffsetY_mm
                .Z += taoObjectArray(intObjectNumber).intGripOffset_mm
            End With

            ' The 10 mm added to the distance is a safety margin. An exception leaves the default
            ' False, so an error counts as out of reach.
            ftnObjectWithinReach = ((ftnDistanceBetweenPoints_mm(tjcJointCoordinates.tpcShoulderBase, tpcObjectGrip) + 10) < constArmLength_mm)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnObjectWithinReach :  " & ex.ToString)
        End Try
    End Function

    '--------------------------------------------------------------------------------
    '
    '   Function:  ftnPickUpDistance
    '
    '   Purpose:   Returns the recommended distance to move before picking up object
    '
    '--------------------------------------------------------------------------------

    Public Function ftnPickUpDistance_mm(ByVal tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer) As Single
        Dim intObjectHt As Integer

        Try
            ' Height of the grip point relative to the shoulder base; assigning it to an Integer
            ' rounds it to whole millimetres.
            intObjectHt = tpcObject.Z + taoObjectArray(intObjectNumber).intGripOffset_mm - tjcJointCoordinates.tpcShoulderBase.Z
            ' Horizontal reach at that height is Sqrt(radius² − height²), with radius
            ' constArmLength_mm plus intShoulderBaseY_mm, less a 50 mm margin and the grip Y
            ' offset. Example: radius 450 and height 270 give Sqrt(202500 − 72900) = 360; minus 50
            ' and a 20 mm offset gives 290. A height beyond the radius gives NaN.
            ftnPickUpDistance_mm = CSng(Sqrt(((constArmLength_mm + intShoulderBaseY_mm) ^ 2) - (intObjectHt ^ 2)) - 50 - taoObjectArray(intObjectNumber).intGripOffsetY_mm)

        Catch ex As Exception
            ' On exception the result stays 0.
            frmDebug.subWriteLogs(" EXCEPTION In ftnPickUpDistance_mm :  " & ex.ToString)
        End Try
    End Function

    ' --------------------------------------------------------------------------------
    '
    '   Function: Grasp Object
    '
    '--------------------------------------------------------------------------------
    Public Function ftnGraspObject(ByVal tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer) As Boolean

        Dim tpcGraspObject As typePointCoordinate
        Dim taOriginalArmAngles As typeArmAngles

        ' Grasp sequence: drive forward if needed, set the wrist rotation, turn to face the grip
        ' point, place the gripper 45 mm short of it, then advance and close. A failed first
        ' placement is retried once after backing off two inches. Any failure homes the arm and
        ' speaks the failure phrase before returning False.
        Try
            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject :  tpcObject(x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)

            ' The current arm angles are the base for the wrist move, so only the wrist rotate
            ' angle changes.
            taOriginalArmAngles = ftnGetArmAngles(True)

            If Not ftnObjectWithinReach(tpcObject, intObjectNumber) Then
                ' boolLocated is passed as True, so ftnForwardToObject makes its full move rather
                ' than a capped 115 mm step.
                tbpBotPose = ftnForwardToObject(tbpBotPose, tpcObject, intObjectNumber, True)
            End If


            '--------------------------------------------------------------------------------
            '                  Rotate gripper angle relative to object
            '--------------------------------------------------------------------------------
            If taoObjectArray(intObjectNumber).intRotation <> 0 Then
                If boolDebugArm = True Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject:   Rotate Gripper")
                End If

                ' The object's intRotation is used directly as the wrist rotate angle; zero leaves
                ' the wrist where it is.
                taOriginalArmAngles.sngWristRotate = taoObjectArray(intObjectNumber).intRotation
                subMoveArmToNewAngles(taOriginalArmAngles, 9)

            End If

            '--------------------------------------------------------------------------------
            '                  GET ARM IN STARTING POSITION
            '--------------------------------------------------------------------------------

            tpcGraspObject = tpcObject
            tpcGraspObject.X += taoObjectArray(intObjectNumber).intGripOffsetX_mm

            ' Turns toward the grip point, which sits intGripOffsetX_mm to the side of the object.
            ' boolLocated False and no localize make this a turn only, with no re-location.
            tbpBotPose = ftnTurnToObject(tbpBotPose, tpcGraspObject, intObjectNumber, False, False)

            'NB - It appears to be much more efficient to turn the bot towards the object and move gripper
            'rather than trying to maneouvre Y-axis forward directly onto object due to W-shaped obstacle avoidance

            tpcGraspObject = tpcObject
            ' After that turn the grip point is treated as straight ahead, so X is zero.
            tpcGraspObject.X = 0
            tpcGraspObject.Y += taoObjectArray(intObjectNumber).intGripOffsetY_mm - 45  'Take gripper above object
            tpcGraspObject.Z += taoObjectArray(intObjectNumber).intGripOffset_mm

            ' The first placement stops 45 mm short in Y; the gripper advances the remaining 45 mm
            ' only if this placement succeeds.
            ftnGraspObject = ftnPlaceGripperAtPoint(tpcGraspObject, 0)
            If ftnGraspObject = False And ftnObjectWithinReach(tpcObject, intObjectNumber) Then   'Try again with movement backwards
                If boolDebugArm = True Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject:   try moving back")
                End If
                ftnBotFwdDistance(tbpBotPose, -2)
                ' Backing two inches puts the object 50.8 mm (2 × 25.4) further ahead in the bot's
                ' frame, so the target Y grows by the same amount.
                tpcGraspObject.Y = tpcGraspObject.Y + 50.8

                ftnGraspObject = ftnPlaceGripperAtPoint(tpcGraspObject, 0)

            End If


            If ftnGraspObject = True Then
                ' If the object is no longer in reach at this point, the bot drives two inches
                ' forward and the target Y shrinks by 50.8 mm to match.
                If (Not ftnObjectWithinReach(tpcObject, intObjectNumber)) Then
                    If boolDebugArm = True Then
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject:   try moving back again")
                    End If
                    ftnBotFwdDistance(tbpBotPose, 2)
                    tpcGraspObject.Y = tpcGraspObject.Y - 50.8

                End If
                tpcGraspObject.Y = tpcGraspObject.Y + 45   'Move gripper to point above object
                If boolDebugArm = True Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject:   position gripper around object")
                End If


                ftnGraspObject = ftnPlaceGripperAtPoint(tpcGraspObject, 9)
                If ftnGraspObject = True Then
                    ' The gripper is closed twice. The second close runs only if the first reports
                    ' success, and its result is what is returned.
                    ftnGraspObject = ftnCloseGripper()
                End If
                If ftnGraspObject = True Then
                    ftnGraspObject = ftnCloseGripper()
                End If
            End If

            If ftnGraspObject = False Then
                ' Homes the arm after any failed step, including a failed close.
                subHome(False)
                subSpeak("play phrase fail")
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnGraspObject :  " & ex.ToString)
            ftnGraspObject = False
        End Try
    End Function


#End Region

#Region "High Level Functions"

    ' --------------------------------------------------------------------------------
    '
    '   Function: Fine Adjust Gripper Near Object
    '
    '--------------------------------------------------------------------------------

    Public Function ftnFineAdjustGripperNearObject(ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer, ByVal boolLocated As Boolean) As typePointCoordinate
        'This function aligns the Wrist rotate and gripper axes to the same position as the object.
        'Ie the centre Z axis of the gripper to the centre Z plane of the object.

        Dim tpcAimPoint As typePointCoordinate

        ' Re-measures the object with the camera and returns the new coordinate, which is also
        ' written back through ByRef tpcObject. A located object more than 100 mm from the gripper
        ' tip is aimed at directly. Otherwise, or when it is not located, the camera aims 35 mm
        ' below the object. Both branches re-locate without the sanity check.
        Try
            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnFineAdjustGripperNearObject :  tpcObject(x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)

            If boolLocated = True And ftnDistanceBetweenPoints_mm(tpcObject, tjcJointCoordinates.tpcGripperEnd) > 100 Then
                ftnAimCameraAtPoint(tpcObject, 50)
                tpcObject = ftnVisuallyLocateObjectCoordinate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False)

            Else
                tpcAimPoint = tpcObject
                tpcAimPoint.Z -= 35
                ftnAimCameraAtPoint(tpcAimPoint, 9999)
                tpcObject = ftnVisuallyLocateObjectCoordinate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False)

            End If

            ftnFineAdjustGripperNearObject = tpcObject

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnFineAdjustGripperNearObject :  " & ex.ToString)
            ' On exception the caller gets whatever tpcObject held when the error occurred.
            ftnFineAdjustGripperNearObject = tpcObject
        End Try
    End Function


    '--------------------------------------------------------------------------------
    '
    '   Function:  ftnPointAndLocate 
    '
    '--------------------------------------------------------------------------------

    Public Function ftnPointAndLocate(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer, ByRef boolLocated As Boolean, ByRef boolPerformSanityCheck As Boolean) As typePointCoordinate

        ' Re-locates the object with the camera when boolLocated is False, then turns the bot
        ' toward it. ftnTurnToObject is called with localize True and calls back here after each
        ' turn, so the pair repeats until the bearing is inside tolerance or stop or shutdown is
        ' set. Changes to the pose, the coordinate and boolLocated reach the caller through ByRef.
        Try
            ftnPointAndLocate = tpcObject
            If boolStop = True Or boolShutDown = True Then
                ' On stop or shutdown the input coordinate is returned unchanged and the bot does
                ' not move.
                Exit Function
            End If
            If boolDebugArm = True Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ##############################   ftnPointAndLocate :  tpcObject(x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
            End If

            '--------------------------------------------------------------------------------
            '                  POINT KINECT CAMERA AT OBJECT
            '--------------------------------------------------------------------------------
            If boolLocated = False Then
                ftnAimCameraAtPoint(tpcObject, 9999)

                ' The sanity-check flag is used only by this locate call.
                tpcObject = ftnVisuallyLocateObjectCoordinate(tbpEstimatedPose, tpcObject, intObjectNumber, boolLocated, boolPerformSanityCheck)
            End If

            tbpEstimatedPose = ftnTurnToObject(tbpEstimatedPose, tpcObject, intObjectNumber, boolLocated, True)

            If boolDebugArm = True Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ##############################  " & "ftnPointAndLocate : " & "(END) (x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
            End If

            ftnPointAndLocate = tpcObject

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnPointAndLocate :  " & ex.ToString)
        End Try
    End Function

    '--------------------------------------------------------------------------------
    '
    '   Function:  ftnForwardToObject
    '
    '--------------------------------------------------------------------------------

    Public Function ftnForwardToObject(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer, ByRef boolLocated As Boolean) As typeBotPose
        Dim sngActualDistanceFwd_mm As Single
        Dim strTemp As String

        ' Drives forward so the object ends up ftnPickUpDistance_mm ahead, then re-locates; does
        ' nothing if the object is already in reach. Returns the shared tbpBotPose, not
        ' tbpEstimatedPose, and updates tpcObject and boolLocated for the caller.
        Try
            ftnForwardToObject = tbpEstimatedPose
            '--------------------------------------------------------------------------
            '                 Move Bot as close as possible to object
            '--------------------------------------------------------------------------
            If ftnObjectWithinReach(tpcObject, intObjectNumber) = False Then
                ' Example: an object at Y 600 mm with a pickup distance of 380 mm gives 220 mm
                ' forward. An object nearer than the pickup distance gives a negative value, and
                ' the bot reverses.
                sngActualDistanceFwd_mm = tpcObject.Y - ftnPickUpDistance_mm(tpcObject, intObjectNumber)

                If boolLocated = False Then
                    ' Without a confirmed location the step is capped at 115 mm, so the bot
                    ' approaches in short moves and re-locates between them.
                    sngActualDistanceFwd_mm = Min(115, sngActualDistanceFwd_mm)
                End If


                ' If the gripper tip would come within 50 mm of the object's Y after the move, the
                ' gripper is moved aside first.
                If tjcJointCoordinates.tpcGripperEnd.Y + sngActualDistanceFwd_mm + 50 > tpcObject.Y Then        'Move gripper away to avoid collision when bot moves forward to object
                    subMoveGripperOutOfWay()
                End If
                If boolDebugArm = True Then
                    strTemp = vbCrLf & ftnElapsedTimeS() & "   ======================== Move closer to object " & sngActualDistanceFwd_mm / 25.4
                    frmDebug.subWriteLogs(strTemp)
                End If

                ' Shifts the estimate into the frame the bot will have after the move, before the
                ' camera confirms it.
                tpcObject.Y = tpcObject.Y - sngActualDistanceFwd_mm

                ' sngBotRadius is in inches and is converted to mm, plus a 20 mm margin. Collision
                ' detection is turned off here and not restored in this function; ftnPickUpObject
                ' and ftnLocateAndPull set it back to True.
                If tpcObject.Y < sngBotRadius * 25.4 + 20 Then
                    boolCollisionDetectionEnable = False
                End If

                tbpBotPose = ftnBotFwdDistance(tbpBotPose, sngActualDistanceFwd_mm / 25.4)   'ftnBotFwdDistance assumes supplied distance in inches

                ' Forcing False makes ftnPointAndLocate re-aim and re-locate, and the caller sees
                ' the object as unlocated afterwards.
                boolLocated = False
                tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False)
            End If

            ftnForwardToObject = tbpBotPose
            If boolDebugArm = True Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  " & "ftnForwardToObject: at object (x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnForwardToObject :  " & ex.ToString)
        End Try
    End Function

    '--------------------------------------------------------------------------------
    '
    '   Function:  ftnTurnToObject
    '
    '--------------------------------------------------------------------------------

    Public Function ftnTurnToObject(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObject As typePointCoordinate, ByVal intObjectNumber As Integer, ByRef boolLocated As Boolean, ByRef boolLocalize As Boolean) As typeBotPose
        Dim sngAdjustment_deg As Single
        Dim sngDistanceToObject As Single

        ' Turns the base so the object lies straight ahead, using the bearing Atan(X/Y) in degrees
        ' (57.29578 per radian). It turns when the bearing is off by more than 2°, or by more than
        ' 1° when the object is within 200 mm of the gripper tip. Example: X 30 and Y 600 give
        ' 2.86° and a turn; X 4 and Y 150 give 1.53°, which turns only when close.
        Try
            ftnTurnToObject = tbpEstimatedPose
            sngAdjustment_deg = (Atan(tpcObject.X / tpcObject.Y) * 57.29578)
            sngDistanceToObject = ftnDistanceBetweenPoints_mm(tpcObject, tjcJointCoordinates.tpcGripperEnd)

            If (Abs(sngAdjustment_deg) > 2 Or (Abs(sngAdjustment_deg) > 1 And sngDistanceToObject < 200)) And boolShutDown = False And boolStop = False Then       ' If object is not centre then turn bot to centre it


                If boolDebugArm = True Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>  " & "ftnTurnToObject: " & " Object located at (xyz)  " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
                End If


                ' The bearing is subtracted from the current orientation, so an object at positive
                ' X lowers the heading.
                ftnTurnToObject = ftnBotTurnToOrientation(tbpEstimatedPose, ftnConvertTo360(tbpEstimatedPose.Orientation - sngAdjustment_deg))

                ' The object is taken as dead ahead after the turn, and boolLocated is cleared so
                ' the next ftnPointAndLocate measures it again.
                tpcObject.X = 0
                boolLocated = False
                If boolLocalize = True Then
                    ftnAimCameraAtPoint(tpcObject, 9999)
                    ' tbpBotPose is set before the call because ftnPointAndLocate receives it
                    ' ByRef and may turn again; the pose it leaves there is what is returned.
                    tbpBotPose = ftnTurnToObject
                    tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False)
                    ftnTurnToObject = tbpBotPose
                End If
            End If

        Catch ex As Exception
            ' On exception the result is whatever was last assigned: the input pose, or the pose
            ' after the turn.
            frmDebug.subWriteLogs(" EXCEPTION In ftnTurnToObject :  " & ex.ToString)
        End Try

    End Function

#End Region

End Class
End Namespace
