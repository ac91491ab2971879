' Controls a robot arm's gripper and joints, converts between servo positions, arm-frame points
' and map locations, and scripts whole fetch-and-deliver runs from the arm to a fixed hand-off
' spot. Entry points that may be called off the UI thread re-enter themselves through Invoke
' before touching hardware. Each hardware sequence takes the arm lock with subGetArmAccess and
' gives it back with subReleaseArmAccess. The delivery routines share boolStop, tbpBotPose and the
' speed and collision flags: each drive step replaces tbpBotPose with the pose it returns, and
' later steps are skipped once boolStop is set.
Imports System.Math

Namespace TorreRio
Partial Public Class frmArm
    Inherits Form


    ''' <summary>
    ''' Returns True only if the jaws stopped short of fully closed, meaning something is between
    ''' them. It returns False early when boolStop is set and is also False when the call was
    ''' marshalled, because the result of Invoke is not assigned.
    ''' </summary>
    Function ftnCloseGripper() As Boolean
        Try
            If Me.InvokeRequired Then
                Dim dlgt As New DelegateCloseGripper(AddressOf ftnCloseGripper)
                Invoke(dlgt, New Object() {})
            Else
                If boolStop Then
                    Exit Function
                End If
                Call subGetArmAccess("ftnCloseGripper")

                ' Raises the torque limit on every servo through the broadcast ID to 1023, the top
                ' of the Dynamixel 0–1023 range, so the jaws squeeze with full force.
                Call dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023)

                Call ftnSetGripperAngle(145)
                ' The position is read only after motion ends, so the reading is where the jaws
                ' actually came to rest.
                Call subWait_ForArmToStopMoving(False)

                ' Servo 7 is the gripper; its raw position is turned into degrees and judged by
                ' ftnGripperGraspingObject.
                ftnCloseGripper = ftnGripperGraspingObject(ftnPositionToDegree(dxl_read_word(7, constPresentPosition)))

                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Close Gripper " & ftnCloseGripper & " " & dxl_read_word(7, constPresentPosition) & " " & sngGripperClosedAngle)
                End If

                Call subReleaseArmAccess()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnCloseGripper :  " & ex.ToString)
        End Try
    End Function

    Sub subOpenGripper()

        Try
            If Me.InvokeRequired Then
                Dim dlgt As New DelegateOpenGripper(AddressOf subOpenGripper)
                Invoke(dlgt, New Object() {})
            Else
                If boolStop Then
                    Exit Sub
                End If
                Call subGetArmAccess("subOpenGripper")

                Call dxl_write_word(7, 32, 500)

                Call dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023)
                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Open Gripper")
                End If

                Call ftnSetGripperAngle(sngGripperOpenAngle)
                Call subWait_ForArmToStopMoving(False)
                Call dxl_write_word(7, 32, 50)

                Call subReleaseArmAccess()

            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subOpenGripper :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a 0–1023 servo position onto a 300 degree span centred on zero: 512 gives 0, 0 gives
    ''' -150 and 1023 gives about 149.7. Any error makes the function return 0.
    ''' </summary>
    Function ftnPositionToDegree(intPosition As Short) As Single

        On Error Resume Next     'In this situation, if error is thrown cannot do anything useful, so just return 
        Return ftnConvertTo180(intPosition * 300 / 1024 - 150)

    End Function

    ''' <summary>
    ''' Inverse of ftnPositionToDegree: 0 degrees gives 512, -150 gives 0, and 90 gives 819.2, which
    ''' the conversion to Short rounds to 819.
    ''' </summary>
    Function ftnDegreeToPosition(sngDegree As Single) As Short
        On Error Resume Next
        Return (ftnConvertTo180(sngDegree) + 150) / 300 * 1024
    End Function

    ''' <summary>
    ''' Clamps a joint angle to the range -115 to 115, so 130 becomes 115 and -200 is first
    ''' normalised by ftnConvertTo180 and then clamped.
    ''' </summary>
    Function ftnJointAngleVerify(sngAngle As Single) As Single
        Try
            sngAngle = ftnConvertTo180(sngAngle)
            sngAngle = Math.Max(sngAngle, -115)
            Return Math.Min(sngAngle, 115)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnJointAngleVerify :  " & ex.ToString)
        End Try
    End Function

    Function ftnGripperGraspingObject(ByRef sngGripperAngle As Single) As Boolean

        Try
            ' The margins of 2 degrees below closed and 4 above open keep a fully closed or fully
            ' open reading from counting as a grasp. For example, with an open angle of 0 and a
            ' closed angle of 145, readings above 4 and below 143 count as holding something.
            Return sngGripperAngle < sngGripperClosedAngle - 2 And sngGripperAngle > sngGripperOpenAngle + 4
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnGripperGraspingObject :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Projects a point sngDistance_mm away from tpcOrigin along two angles given in degrees;
    ''' 0.017453 converts them to radians. Y is the forward axis, YX turns toward X and YZ tilts
    ''' toward Z. The three offsets always have total length sngDistance_mm, since cos²a·cos²b +
    ''' sin²b + sin²a·cos²b = 1. With 100 mm and both angles 0, only Y grows by 100; with YX = 90, X
    ''' grows by 100 instead.
    ''' </summary>
    Function ftnPointFromPoint(tpcOrigin As typePointCoordinate, sngDistance_mm As Single, sngAngleYZ As Single, sngAngleYX As Single) As typePointCoordinate
        Try
            Dim sngTopBottomDistance As Single = sngDistance_mm * Math.Cos(sngAngleYZ * 0.017453) * Math.Cos(sngAngleYX * 0.017453)
            ftnPointFromPoint.Y = tpcOrigin.Y + sngTopBottomDistance
            ftnPointFromPoint.X = tpcOrigin.X + sngDistance_mm * Math.Sin(sngAngleYX * 0.017453)
            ftnPointFromPoint.Z = tpcOrigin.Z + sngDistance_mm * Math.Sin(sngAngleYZ * 0.017453) * Math.Cos(sngAngleYX * 0.017453)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnPointFromPoint :  " & ex.ToString)
        End Try
    End Function

    Function ftnDistanceBetweenPoints_mm(tpcCoordinate1 As typePointCoordinate, tpcCoordinate2 As typePointCoordinate) As Single
        Try
            ' Straight-line distance, so points 3 mm apart in X and 4 mm apart in Y are 5 mm
            ' apart.
            Return Math.Sqrt((tpcCoordinate2.X - tpcCoordinate1.X) ^ 2 + (tpcCoordinate2.Y - tpcCoordinate1.Y) ^ 2 + (tpcCoordinate2.Z - tpcCoordinate1.Z) ^ 2)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnDistanceBetweenPoints_mm :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Requires exact equality on all three axes, and any error makes it return False.
    ''' </summary>
    Function ftnPointsAreSame(tpcCoordinate1 As typePointCoordinate, tpcCoordinate2 As typePointCoordinate) As Boolean
        On Error Resume Next
        Return tpcCoordinate2.X = tpcCoordinate1.X And tpcCoordinate2.Y = tpcCoordinate1.Y And tpcCoordinate2.Z = tpcCoordinate1.Z
    End Function

    Function ftnConvertPointToMapCoordinate(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObjectCoordinate As typePointCoordinate) As typeMapCoordinate
        Try
            ' Uses only the horizontal X and Y offsets in millimetres, divided by 10 to get
            ' centimetres before the conversion to inches.
            Dim sngLongDistance As Single = Math.Sqrt(tpcObjectCoordinate.X ^ 2 + tpcObjectCoordinate.Y ^ 2) / 10

            Dim sngDistance As Single = ftnCmToInches(sngLongDistance)
            Dim sngAngle As Single
            ' When Y is 0, the division is skipped and the bearing is fixed at 90 whatever the
            ' sign of X.
            If tpcObjectCoordinate.Y = 0 Then
                sngAngle = 90
            Else
                ' Gives the bearing in degrees (57.29578 per radian); X = 100 and Y = 100 give 45,
                ' which is passed on negated as -45.
                sngAngle = Math.Atan(tpcObjectCoordinate.X / tpcObjectCoordinate.Y) * 57.29578
            End If
            Return ftnLocationFromEstimatedPose(tbpEstimatedPose, 0 - sngAngle, sngDistance)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnConvertPointToMapCoordinate :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Works roughly in reverse to ftnConvertPointToMapCoordinate but takes the object as straight
    ''' ahead: X is 0 and Y is the map distance times 25.4, turning inches into millimetres. For
    ''' example, 10 map units become 254 mm.
    ''' </summary>
    Function ftnConvertLocationToPointCoordinate(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcObjectLocation As typeMapCoordinate, ByRef intObjectHeight_mm As Integer) As typePointCoordinate
        Try
            ftnConvertLocationToPointCoordinate.X = 0
            ftnConvertLocationToPointCoordinate.Y = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tmcObjectLocation) * 25.4
            ftnConvertLocationToPointCoordinate.Z = intObjectHeight_mm
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnConvertLocationToPointCoordinate :  " & ex.ToString)
        End Try
    End Function

    Function ftnConvertToTPC(intX As Integer, intY As Integer, intZ As Integer) As typePointCoordinate
        Try
            ftnConvertToTPC.X = intX
            ftnConvertToTPC.Y = intY
            ftnConvertToTPC.Z = intZ
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnConvertToTPC :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' True only when joints 2, 4, 6 and 7 have all been still for over 90 seconds. Joints 3 and 5
    ''' are not checked because they are always commanded together with joints 2 and 4.
    ''' </summary>
    Function ftnArmInactive() As Boolean
        Try
            Dim dtTimeThreshold As DateTime = Now.AddSeconds(-90)
            Return DateTime.Compare(timeJointMove(2), dtTimeThreshold) < 0 And DateTime.Compare(timeJointMove(4), dtTimeThreshold) < 0 And
                    DateTime.Compare(timeJointMove(6), dtTimeThreshold) < 0 And DateTime.Compare(timeJointMove(7), dtTimeThreshold) < 0
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnArmInactive :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Sets the same torque limit on all servos at once while holding the arm lock.
    ''' </summary>
    Sub subSetTorqueLimit(ByRef intTorqueLimit As Integer)
        Call subGetArmAccess("subSetTorqueLimit")
        Call dxl_write_word(BROADCAST_ID, constTorqueLimit, intTorqueLimit)
        Call subReleaseArmAccess()
    End Sub

    ''' <summary>
    ''' Runs pick-up, carry to map point (70, 195), turn to 180 and present the item, each stage
    ''' only if the previous one succeeded and boolStop is still clear. Failures are logged with a
    ''' stage number. Homing, backing off 6 and docking happen on every non-marshalled run, success
    ''' or not.
    ''' </summary>
    Function ftnDeliverObject(intObjectNumber As Integer) As Boolean

        Try
            ftnDeliverObject = False

            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(" ftnDeliverObject:  INVOKE ")
                Dim dlgt As New DelegateDeliverObject(AddressOf ftnDeliverObject)
                Invoke(dlgt, New Object() {intObjectNumber})
            Else
                frmDebug.subWriteLogs(" ftnDeliverObject:  START ")
                ' boolStop is cleared first, so a stop left over from an earlier task does not
                ' abort this run.
                boolStop = False
                ftnDeliverObject = ftnDriveToAndGetObject(intObjectNumber)
                If ftnDeliverObject And Not boolStop Then
                    ' A failed grasp is only announced; the carry still goes ahead.
                    If Not ftnCloseGripper() Then
                        Call subSpeak("play phrase 'Oh Oh'")
                    End If
                    ftnDeliverObject = ftnDriveToDestinationTop(tbpBotPose, ftnConvertToTMC(70, 195))
                Else
                    frmDebug.subWriteLogs(" ftnDeliverObject:  ftnDeliverObject  = " & ftnDeliverObject & ", boolStop = " & boolStop)
                End If
                If ftnDeliverObject And Not boolStop Then
                    tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 180)
                    ftnDeliverObject = ftnPlaceGripperAtPoint(ftnConvertToTPC(0, 350, MAXNUM_TXPARAM), 0)
                Else
                    frmDebug.subWriteLogs(" ftnDeliverObject:  ftnDeliverObject2  = " & ftnDeliverObject & ", boolStop = " & boolStop)
                End If
                If ftnDeliverObject And Not boolStop Then
                    Call subOpenGripper()
                    Call subSpeak("play phrase 'Enjoy'")
                    ' Returns True only when every stage succeeded and the gripper was opened at
                    ' the hand-off point.
                    ftnDeliverObject = True
                Else
                    frmDebug.subWriteLogs(" ftnDeliverObject:  ftnDeliverObject3  = " & ftnDeliverObject & ", boolStop = " & boolStop)
                End If
                Call subHome(True)
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                frmDock.subDock()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnDeliverObject :  " & ex.ToString)
        End Try
    End Function

    Sub subDeliverFromFridge(intObjectNumber As Integer)

        Try
            ' Clearing boolStop before the thread check means it is cleared both here and again
            ' when the marshalled call re-enters.
            boolStop = False
            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(" subDeliverFromFridge:  INVOKE ")
                Dim dlgt As New DelegateDeliverfromFridge(AddressOf subDeliverFromFridge)
                Invoke(dlgt, New Object() {intObjectNumber})
            Else
                ' If pulling fails, the Rcc connection is closed and the bot backs off 6 before
                ' docking, without touching the fridge.
                If ftnDriveToAndPullObject(5) Then
                    UpDnObject.Value = intObjectNumber
                    ' Records whether the item was picked up; the carry below is attempted only
                    ' while this stays True.
                    Dim boolObjectItStillHere As Boolean = ftnGetItemFromFridge(intObjectNumber)
                    frmTorreRioTop.subCloseRcc()
                    If Not boolStop Then
                        ftnDriveToDestinationTop(tbpBotPose, ftnConvertToTMC(MAXNUM_TXPARAM, 70))
                        Call subHome(False)

                        ' VB's And does not short-circuit, so ftnCloseGripper runs here even when
                        ' nothing was picked up.
                        If boolObjectItStillHere And Not ftnCloseGripper() Then
                            Call subSpeak("play phrase 'Oh Oh'")
                        End If
                        ftnDriveToDestinationTop(tbpBotPose, ftnConvertToTMC(70, 90))
                        ' The gripper is closed again after the drive to (70, 90), and the result
                        ' decides whether the item is carried to the hand-off point; otherwise the
                        ' bot pauses 5 seconds unless stopped.
                        If Not boolStop And boolObjectItStillHere And ftnCloseGripper() Then
                            Call subHome(False)
                            ftnDriveToDestinationTop(tbpBotPose, ftnConvertToTMC(70, 195))
                            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 180)
                            Call ftnPlaceGripperAtPoint(ftnConvertToTPC(0, 350, MAXNUM_TXPARAM), 0)
                            Call subOpenGripper()
                            Call subSpeak("play phrase 'Enjoy'")
                        Else
                            If Not boolStop Then
                                Call subWait_ms(5000)
                            End If
                        End If
                        Call subHome(True)
                        tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                        Call subCloseFridge()
                    End If
                Else
                    frmDebug.subWriteLogs(" subDeliverFromFridge:  ftnDriveToAndPullObject failed")
                    frmTorreRioTop.subCloseRcc()
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                End If

                frmDock.subDock()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDeliverFromFridge :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only if ftnLocateAndPickUp succeeded on the first try or after one retry from 6
    ''' units further back. Any exception gives False.
    ''' </summary>
    Function ftnGetItemFromFridge(intObjectNumber As Integer) As Boolean

        Try
            ftnGetItemFromFridge = False
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, 4)
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
            Call subWait_ms(3000)
            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 90)
            ' Speed is capped at 10 and collision detection turned off only for the 10 unit
            ' reverse; both are restored straight after.
            sngBotLinearVelocityPlanned = Min(sngBotLinearVelocityMax, 10)
            Call subRecalculateBotSpeeds()
            boolCollisionDetectionEnable = False
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, -10)
            boolCollisionDetectionEnable = True
            sngBotLinearVelocityPlanned = sngBotLinearVelocityMax
            Call subRecalculateBotSpeeds()
            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 180)
            ftnGetItemFromFridge = ftnLocateAndPickUp(intObjectNumber)
            If Not ftnGetItemFromFridge Then
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                ftnGetItemFromFridge = ftnLocateAndPickUp(intObjectNumber)
            End If
            If Not ftnGetItemFromFridge Then
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
            End If
            ' The gripper is closed again at 135 and at 90 degrees, with a short back-and-forth
            ' move between, each time only if an item was picked up.
            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 135)
            If ftnGetItemFromFridge Then ftnCloseGripper()
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, -3)
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, 3)
            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 90)
            If ftnGetItemFromFridge Then ftnCloseGripper()
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, 20)
            ' After these moves, the location uncertainty is set to 20 on each axis and the
            ' heading uncertainty to 45 before re-localizing, replacing whatever uncertainty had
            ' built up.
            tbpBotPose.LocationUncertainty.X = 20
            tbpBotPose.LocationUncertainty.Y = 20
            tbpBotPose.OrientationUncertainty = 45
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnGetItemFromFridge :  " & ex.ToString)
            ftnGetItemFromFridge = False
        End Try


    End Function

    ''' <summary>
    ''' Does nothing when boolStop is set. Otherwise it drives to (180, 188), faces 270,
    ''' re-localizes and then turns to 270 again, so the heading is corrected against the updated
    ''' pose.
    ''' </summary>
    Sub subCloseFridge()

        Try
            If Not boolStop Then
                ftnDriveToDestinationTop(tbpBotPose, ftnConvertToTMC(180, 188))
                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 270)
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 270)
                ' Slow, unguarded manoeuvre: at most speed 10 with collision detection off for the
                ' 42 unit reverse, the turn to 0 and the final 2 unit reverse, then both settings
                ' are restored.
                sngBotLinearVelocityPlanned = Min(sngBotLinearVelocityMax, 10)
                Call subRecalculateBotSpeeds()
                boolCollisionDetectionEnable = False
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -42)
                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 0)
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -2)
                boolCollisionDetectionEnable = True
                sngBotLinearVelocityPlanned = sngBotLinearVelocityMax
                Call subRecalculateBotSpeeds()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subCloseFridge :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Joints 2 and 3 drive the shoulder together, with joint 2 mirrored as 1024 minus the
    ''' position. For example, 30 degrees gives position 614 for joint 3 and 410 for joint 2.
    ''' Because And does not short-circuit, both servos are commanded even if the first one fails.
    ''' </summary>
    Function ftnSetShoulderAngle(sngAngle As Single) As Boolean 'This function results in moving joints 2 & 3
        Try
            sngAngle = ftnJointAngleVerify(sngAngle)
            taaArmAngles.sngShoulder = sngAngle
            Dim intPosition As Short = ftnDegreeToPosition(sngAngle)

            ftnSetShoulderAngle = ftnSetDynamixelPosition(2, 1024 - intPosition) And ftnSetDynamixelPosition(3, intPosition)

            If boolSimulatedMovement Then taaArmAngles.sngShoulder = sngAngle
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnSetShoulderAngle :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Joint 4 takes the position directly and joint 5 the mirrored one. The clamped angle is
    ''' stored before the move is sent.
    ''' </summary>
    Function ftnSetElbowAngle(sngAngle As Single) As Boolean    'This function results in moving joints 4 & 5
        Try
            sngAngle = ftnJointAngleVerify(sngAngle)
            taaArmAngles.sngElbow = sngAngle
            Dim intPosition As Short = ftnDegreeToPosition(sngAngle)

            ftnSetElbowAngle = ftnSetDynamixelPosition(4, intPosition) And ftnSetDynamixelPosition(5, 1024 - intPosition)

            ' In simulated mode the stored elbow angle is replaced by its sum with the stored
            ' shoulder angle, so it no longer equals the commanded joint angle.
            If boolSimulatedMovement Then taaArmAngles.sngElbow = sngAngle + taaArmAngles.sngShoulder
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnSetElbowAngle :  " & ex.ToString)
            ftnSetElbowAngle = False
        End Try
    End Function

End Class
End Namespace
