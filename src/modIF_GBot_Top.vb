' Translates text commands such as "move", "stop", "pose" and "battery" into byte requests that
' ftnSendGBot_CommandTop sends to wheels 0 and 1, and turns the replies into reply strings.
' ftnGBot_Command splits the text and dispatches it. A move takes its kind (turn, straight or
' curve) from the module-level planned move type, computes step counts, velocities and
' accelerations, and goes through subResetWheels and subMoveCommand. Shared state (tmiMoveInfo,
' tbpBotPose, planned poses and velocities) decides whether wheels are reconfigured, whether pose
' comes from hardware or a cache, and whether a call blocks until motion ends. Pose queries undo
' the move arithmetic: wheel steps become centimetres, then degrees or inches, with the pre-move
' padding removed.
Imports TorreRio.modUtilities

Namespace TorreRio
Module modIF_GBot_Top

   ''' <summary>
   ''' Divisor in the turn padding of ftnMoveTurn and in its removal in ftnHysterisesCorrectedAngle.
   ''' Both must use the same value so a reported angle lands near the requested one.
   ''' </summary>
   Private Const sngTurnFudgeFactor As Single = 60
   ''' <summary>
   ''' Inches added to straight moves and later subtracted from odometry. At 0, straight moves get
   ''' no padding.
   ''' </summary>
   Private Const constGBotFwdHysterises = 0
   ''' <summary>
   ''' Degrees added to each turn on top of the proportional padding, and subtracted again when
   ''' reading the angle back.
   ''' </summary>
   Private Const constGBotTurnHysterises = 1

   ''' <summary>
   ''' Returns "" for an unknown first word, for "move" while boolStop is set, for any command while
   ''' boolShutDown is set, and when an exception is caught. In simulated movement only "play"
   ''' reaches the robot.
   ''' </summary>
   Public Function ftnGBot_Command(ByRef strCommand As String) As String

      Dim strReturnvalue As String = ""

      Try

         Dim strParsedText() As String
         If boolDebugGBotIF Then
            frmDebug.subWriteLogs(" }}}}}}}}}}==== ")
            frmDebug.subWriteLogs(" }}}}}}}}}}====     Sent to Bot:    " & strCommand)
         End If
         ' Split always yields at least one element, so index 0 is safe. Handlers that read index
         ' 1 or later must cope with a missing word themselves.
         strParsedText = strCommand.Split(" "c)
         If Not boolShutDown And (Not boolSimulatedMovement Or strParsedText(0) = "play") Then

            Select Case strParsedText(0)

               Case "move"

                  If Not boolStop Then
                     Return ftnMoveCommand(strParsedText, strCommand)
                  End If

               Case "battery"

                  Return ftnGetBattery(strParsedText, strCommand)

               Case "input"

                  ' AndAlso keeps a bare "input" from indexing past the end. The analog reply is
                  ' returned at the end of the function, not directly here.
                  If UBound(strParsedText) > 0 AndAlso strParsedText(1) = "analog" Then
                     strReturnvalue = ftnGetAnalog(strParsedText, strCommand)
                  End If

               Case "play"

                  Return ftnSpeak(strCommand)

               Case "pose"

                  Return ftnGetPoseFromOdometryTop()

               Case "moving"

                  Return ftnMoving()

               Case "bumper"

                  Return 7

               Case "stop"

                  ' The second word sets the stopped power and shadows the module-level value. A
                  ' bare "stop" holds with the module-level value.
                  Return ftnStop(strParsedText, If(UBound(strParsedText) >= 1, Val(strParsedText(1)), intPowerStopped))

            End Select


         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnGBot_Command :  " & ex.ToString())
      End Try

      Return strReturnvalue

   End Function

   ''' <summary>
   ''' While a move command is being issued it answers from cached flags, not the wheels, so it does
   ''' not send queries in the middle of setup.
   ''' </summary>
   Public Function ftnMoving() As String

      Try

         If tmiMoveInfo.boolMoveCommandInProgress Then

            Return boolBotConnected And tmiMoveInfo.boolBotIsMoving

         Else

            ' Only bit 0 of each wheel's reply is used. A 0 bit on either wheel counts as moving.
            Dim byteReply0 As Byte = ftnSendGBot_CommandTop(4, 0, 49, 0, 0, 0, 0, 0, 0, 2) And 1
            Dim byteReply1 As Byte = ftnSendGBot_CommandTop(4, 1, 49, 0, 0, 0, 0, 0, 0, 2) And 1
            Return (boolBotConnected And (byteReply0 = 0 Or byteReply1 = 0 Or tmiMoveInfo.boolMoveCommandInProgress)).ToString
         End If

      Catch ex As Exception
         ftnMoving = "False"
         frmDebug.subWriteLogs(" EXCEPTION in ftnMoving :  " & ex.ToString())
      End Try

   End Function

   ''' <summary>
   ''' The move kind comes from tomTypeOfMovePlanned, not from the text. The text only supplies the
   ''' number in position 1 for turns and straight moves. "OK" is returned even when the handler
   ''' logged an exception.
   ''' </summary>
   Private Function ftnMoveCommand(ByRef strParsedText() As String, strCommand As String) As String

      Try
         If boolDebugDrive Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnMoveCommand: " & strCommand)
         End If

         Dim tmiMove As typeMoveInfo = tmiMoveInfo
         Select Case tomTypeOfMovePlanned
            Case TypeOfMove.TURN
               ftnMoveTurn(strParsedText)

            Case TypeOfMove.FWD
               ftnMoveFwd(strParsedText)

            Case TypeOfMove.CURVE
               ftnMoveCurved()
         End Select

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnMoveCommand :  " & ex.ToString())
      End Try

      Return "OK"

   End Function

   Public Function ftnMoveTurn(ByRef strParsedText() As String) As String

      Try
         ' The scale factor is used as given. Velocity does not depend on the angle.
         Dim intVelocityWheels As Integer = sngBotAngularVelocity * 4100

         Dim sngAngle As Single = Val(strParsedText(1))

         ' Pads the requested angle so the wheels overshoot by 1° plus 1/60 of the angle. For
         ' example, 30 becomes 30 + 1 + 0.5 = 31.5 and -30 becomes -31.5. Course corrections skip
         ' the padding.
         If Not tmiMoveInfo.boolCourseCorrection Then
            If sngAngle > 0 Then
               sngAngle += (1 + sngAngle / sngTurnFudgeFactor)
            Else
               sngAngle -= (1 - sngAngle / sngTurnFudgeFactor)
            End If
         End If

         ' Arc length each wheel travels about the centre: π × separation × angle / 360. With a 20
         ' cm separation and 60°, that is about 10.47 cm per wheel, then converted to steps.
         Dim intSteps As Integer = ftnCmsToSteps(-Math.PI * sngBotWheelSeparation / 360 * sngAngle)

         Dim intAcceleration As Integer = sngBotAngularAcceleration * 245 / 200

         subResetWheels(0, intAcceleration, intAcceleration)
         ' Both wheels get the same signed count, while ftnMoveFwd sends opposite signs. Odometry
         ' follows this by adding the two wheel readings for turns and subtracting them for
         ' straight moves.
         subMoveCommand(-intSteps, -intSteps, intVelocityWheels, intVelocityWheels)

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnMoveTurn :  " & ex.ToString())
      End Try

      Return "OK"

   End Function

   Public Function ftnMoveFwd(ByRef strParsedText() As String) As String

      Try

         Dim intVelocityWheels As Integer = sngBotLinearVelocityPlanned * 18700

         ' The distance is in inches, as ftnInchesToCm shows. Val returns 0 for non-numeric text,
         ' which produces a zero-step move.
         Dim sngDistance As Single = Val(strParsedText(1))

         If Not tmiMoveInfo.boolCourseCorrection Then
            If sngDistance > 0 Then
               sngDistance += constGBotFwdHysterises
            Else
               sngDistance -= constGBotFwdHysterises
            End If
         End If

         Dim intSteps As Integer = ftnCmsToSteps(ftnInchesToCm(sngDistance))

         Dim intAcceleration As Integer = sngBotLinearAcceleration * 245 / 70

         subResetWheels(0, intAcceleration, intAcceleration)

         ' Opposite signs on the two wheels give a straight move.
         subMoveCommand(-intSteps, intSteps, intVelocityWheels, intVelocityWheels)

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnMoveFwd :  " & ex.ToString())
      End Try

      Return "OK"

   End Function

   Public Function ftnMoveCurved() As String

      Try

         '---------------- Load Move Information

         Dim sngCurveStartToTargetHeading As Single
         Dim sngDistance As Single
         Dim sngDistanceAngleFudgeFactor As Single
         Dim boolArcCenterIsOnLeft As Boolean
         Dim tmcArcCenter As typeMapCoordinate
         ' Fills the out variables from the planned start and target poses. The code below treats
         ' sngDistance as the arc radius in inches and sngCurveStartToTargetHeading as the swept
         ' angle in degrees.
         subDeriveCurveVariables(tbpStartingPosePlanned, tbpTargetPosePlanned, sngDistance, boolArcCenterIsOnLeft, tmcArcCenter, sngCurveStartToTargetHeading, sngDistanceAngleFudgeFactor)

         '---------------- Set inside and outside wheel distance and ratio

         Dim sngHalfWheelSeparation As Single = ftnCmToInches(sngBotWheelSeparation) / 2

         ' 0.01745329 is π/180, so each value is an arc length: (radius ± half the wheel
         ' separation) × the angle in radians. The names say radius, but the values are the outer
         ' and inner wheel path lengths in inches.
         Dim sngLargerRadius As Single = 0.01745329 * (sngDistance + sngHalfWheelSeparation) * sngCurveStartToTargetHeading
         Dim sngSmallerRadius As Single = 0.01745329 * (sngDistance - sngHalfWheelSeparation) * sngCurveStartToTargetHeading

         Dim intLargerDistance As Integer = ftnCmsToSteps(ftnInchesToCm(sngLargerRadius))
         Dim intSmallerDistance As Integer = ftnCmsToSteps(ftnInchesToCm(sngSmallerRadius))

         ' Splits the length ratio evenly between the wheels. A ratio of 1.5 gives 1.25, so the
         ' outer wheel runs 1.25× the base speed and the inner wheel 1/1.25×.
         Dim sngSpeedRatio As Single = ((sngLargerRadius / sngSmallerRadius) - 1) / 2 + 1

         '---------------- Set velocities

         Dim sngSpeedScale As Single = 18700 * sngBotLinearVelocityMax
         Dim intSmallerWheelVelocity As Integer = sngSpeedScale / sngSpeedRatio
         Dim intLargerWheelVelocity As Integer = sngSpeedScale * sngSpeedRatio

         ' Caps the outer wheel at 1.3× base and scales the inner wheel by the same factor to keep
         ' the ratio. With a base of 18700 and a ratio of 1.5: outer 28050 is capped to 24310, and
         ' inner 12467 becomes about 10805.
         intSmallerWheelVelocity = intSmallerWheelVelocity * System.Math.Min(intLargerWheelVelocity, 1.3 * sngSpeedScale) / intLargerWheelVelocity
         intLargerWheelVelocity = System.Math.Min(intLargerWheelVelocity, 1.3 * sngSpeedScale)
         ' Mean wheel speed after capping, back in the units of sngBotLinearVelocityMax. In the
         ' example above, (24310 + 10805) / 2 / 18700 ≈ 0.94. It is recorded by subMoveCommand
         ' through ftnSetMoveInfo.
         sngBotLinearVelocityPlanned = (intLargerWheelVelocity + intSmallerWheelVelocity) / 2 / 18700

         '---------------- Set Acceleration

         Dim intSmallerWheelAcceleration As Integer
         Dim intLargerWheelAcceleration As Integer
         ' A curve begun while already moving uses 1.5× acceleration. subResetWheel ignores
         ' acceleration while moving, though, so only the start-from-rest values reach the wheels.
         If tmiMoveInfo.boolBotIsMoving Then
            intLargerWheelAcceleration = 245 * sngBotLinearAcceleration / 70 * sngSpeedRatio * 1.5
            intSmallerWheelAcceleration = 245 * sngBotLinearAcceleration / 70 / sngSpeedRatio * 1.5
         Else
            intLargerWheelAcceleration = 245 * sngBotLinearAcceleration / 70 * sngSpeedRatio
            intSmallerWheelAcceleration = 245 * sngBotLinearAcceleration / 70 / sngSpeedRatio
         End If

         ' Called once with the capped planned velocity and again after it is reset to the maximum
         ' at the end.
         subRecalculateBotSpeeds()

         '---------------- Set wheels & move

         If boolArcCenterIsOnLeft Then
            subResetWheels(0, intSmallerWheelAcceleration, intLargerWheelAcceleration)
            ' The curve passes the inner values as the second and third arguments (wheel 0) and
            ' the outer values as the first and fourth (wheel 1). The acceleration order above
            ' matches.
            subMoveCommand(-intLargerDistance, intSmallerDistance, intSmallerWheelVelocity, intLargerWheelVelocity)
         Else
            subResetWheels(0, intLargerWheelAcceleration, intSmallerWheelAcceleration)
            subMoveCommand(-intSmallerDistance, intLargerDistance, intLargerWheelVelocity, intSmallerWheelVelocity)
         End If

         sngBotLinearVelocityPlanned = sngBotLinearVelocityMax

         subRecalculateBotSpeeds()

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnMoveCurved :  " & ex.ToString())
      End Try

      Return "OK"

   End Function

   ''' <summary>
   ''' The first acceleration goes to wheel 0, the second to wheel 1.
   ''' </summary>
   Private Sub subResetWheels(ByRef byteProfile As Byte, ByRef intAccelL As Integer, ByRef intAccelR As Integer)

      Try
         subResetWheel(0, byteProfile, intAccelL)
         subResetWheel(1, byteProfile, intAccelR)
      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subResetWheels :  " & ex.ToString())
      End Try

   End Sub

   Public Sub subResetWheel(ByRef byteWheel As Byte, ByRef byteProfile As Byte, ByRef intAcceleration As Integer)

      Try

         ' Only reconfigures a wheel at rest. A move issued mid-motion keeps the profile and
         ' acceleration already set.
         If Not tmiMoveInfo.boolBotIsMoving Then

            '---- Set cycle
            ftnSendGBot_CommandTop(4, byteWheel, 57, 0, 0, 0, 0, 0, 0, 0)
            ftnSendGBot_CommandTop(6, byteWheel, 128, 0, 0, 0, 0, 0, 0, 0)

            '---- Set profile
            ftnSendGBot_CommandTop(6, byteWheel, 160, 0, byteProfile, 0, 0, 0, 0, 0)

            '---- Mode 0 Set acceleration
            ftnSendGBot_CommandTop(8, byteWheel, 144, ftnHiByte(ftnHiWord(intAcceleration)), ftnHiWord(intAcceleration) And 255, ftnHiByte(ftnLoWord(intAcceleration)), ftnLoWord(intAcceleration) And 255, 0, 0, 0)
            ' The 32-bit acceleration is sent most significant byte first, split through
            ' ftnHiWord/ftnLoWord and ftnHiByte. The same layout is used for steps and velocity.
            ftnSendGBot_CommandTop(8, byteWheel, 145, ftnHiByte(ftnHiWord(intAcceleration)), ftnHiWord(intAcceleration) And 255, ftnHiByte(ftnLoWord(intAcceleration)), ftnLoWord(intAcceleration) And 255, 0, 0, 0)

            ftnSendGBot_CommandTop(8, byteWheel, 19, 3, 41, 10, 187, 0, 0, 0)

         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subResetWheel :  " & ex.ToString())
      End Try

   End Sub


   ''' <summary>
   ''' Wheel 0 receives the second and third arguments and wheel 1 the first and fourth, whatever
   ''' the parameter names suggest. Starting from rest, this call blocks until motion ends. Called
   ''' while moving, it returns at once and leaves the wait and the drop to stopped power to the
   ''' call that started from rest.
   ''' </summary>
   Public Sub subMoveCommand(intStepsR As Integer, intStepsL As Integer, intVelocityL As Integer, intVelocityR As Integer)

      Try

         ' Captured before ftnSetMoveInfo changes the move state. It decides both the setup path
         ' and whether this call waits.
         Dim boolWasMoving As Boolean = tmiMoveInfo.boolBotIsMoving

         If Not boolWasMoving Then

            '---------------- Mode selection

            ftnSendGBot_CommandTop(6, 0, 235, 0, 0, 0, 0, 0, 0, 0)
            ftnSendGBot_CommandTop(6, 1, 235, 0, 0, 0, 0, 0, 0, 0)

            '---------------- Modal mode-set

            ftnSendGBot_CommandTop(6, 0, 52, 255, 254, 0, 0, 0, 0, 0)
            ftnSendGBot_CommandTop(6, 1, 52, 255, 254, 0, 0, 0, 0, 0)

            '---------------- Modal mode 0 Brake

            subSetPower(intPowerMoving * 32768 / 100)

         Else

            '---------------- Modal mode movement

            ftnSendGBot_CommandTop(8, 0, 77, 0, 0, 0, 0, 0, 0, 0)
            ftnSendGBot_CommandTop(8, 1, 77, 0, 0, 0, 0, 0, 0, 0)

         End If

         '---------------- Mode 1 Provide number of steps to take

         Dim uintStepsL As UInt32 = CUInt(intStepsL And &HFFFFFFFFL)
         Dim uintStepsR As UInt32 = CUInt(intStepsR And &HFFFFFFFFL)
         ftnSendGBot_CommandTop(8, 0, 16, ftnHiByte(ftnHiWord(uintStepsL)), ftnHiWord(uintStepsL) And 255, ftnHiByte(ftnLoWord(uintStepsL)), ftnLoWord(uintStepsL) And 255, 0, 0, 0)
         ftnSendGBot_CommandTop(8, 1, 16, ftnHiByte(ftnHiWord(uintStepsR)), ftnHiWord(uintStepsR) And 255, ftnHiByte(ftnLoWord(uintStepsR)), ftnLoWord(uintStepsR) And 255, 0, 0, 0)

         subSetWheelVelocity(intVelocityL, intVelocityR)

         ' Records the planned move kind, poses and velocity, so odometry can interpret wheel
         ' counts against the starting pose.
         ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True, sngBotLinearVelocityPlanned)

         subUpdateAll()

         ' Odometry measures from the starting pose, so the cached pose is reset to it before the
         ' in-progress flag is cleared. Clearing that flag lets pose, moving and battery queries
         ' read the hardware again.
         tbpBotPose = tbpStartingPosePlanned
         tmiMoveInfo.boolMoveCommandInProgress = False

         If Not boolWasMoving Then

            ' Polls every 45 ms. boolBotIsMoving has to be cleared elsewhere, otherwise only
            ' shutdown or stop ends the loop.
            Do While tmiMoveInfo.boolBotIsMoving And Not boolShutDown And Not boolStop
               subWait_ms(45)
            Loop

            ' Waits 600 ms after motion ends before lowering power, then applies the stopped
            ' power.
            subWait_ms(600)

            subSetPower(intPowerStopped * 32768 / 100)
            subUpdateAll()

         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subMoveCommand :  " & ex.ToString())
         ' Clears the flag so later queries go to the hardware instead of returning cached values
         ' indefinitely.
         tmiMoveInfo.boolMoveCommandInProgress = False
      End Try

   End Sub

   Private Function ftnGetPoseFromOdometryTop() As String

      Try
         Dim tbpPose As typeBotPose = ftnGetPoseFromOdometry()
         ' The reply is "OK x y orientation", separated by spaces.
         Return "OK " & tbpPose.Location.X.ToString() & " " & tbpPose.Location.Y.ToString() & " " & tbpPose.Orientation
      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnGetPoseFromOdometry :  " & ex.ToString())
         Return "ERROR"
      End Try

   End Function

   Private Function ftnGetPoseFromOdometry() As typeBotPose

      Dim tbpPose As typeBotPose = tbpBotPose

      Try

         ' While a move command is being issued, wheel counts are not yet consistent with the
         ' recorded move, so the cached pose is returned.
         If Not tmiMoveInfo.boolMoveCommandInProgress Then

            Dim tmiMove As typeMoveInfo = tmiMoveInfo

            Dim sngCmsFromStartR As Single
            Dim sngCmsFromStartL As Single
            subGetRawOdometryGBot(sngCmsFromStartL, sngCmsFromStartR)

            Dim sngCmsForCalculation As Single

            Select Case tmiMove.tomTypeOfMove
               Case TypeOfMove.TURN
                  ' Inverse of the arc formula in ftnMoveTurn without the padding. With a 20 cm
                  ' separation and 10.47 cm on each wheel, (20.94) × 180 / 20 / π ≈ 60°.
                  sngCmsForCalculation = (sngCmsFromStartL + sngCmsFromStartR) * 180 / sngBotWheelSeparation / Math.PI

                  Dim sngCorrectedAngleFromStart As Single = ftnHysterisesCorrectedAngle(sngCmsForCalculation)

                  Return ftnTurnDR(tmiMove.tbpStartingPose, sngCorrectedAngleFromStart, False)

               Case TypeOfMove.FWD
                  ' Straight and curved moves drive the wheels with opposite signs, so subtracting
                  ' the readings and halving gives the signed mean travel.
                  Dim sngCmsAverage As Single = (sngCmsFromStartL - sngCmsFromStartR) / 2
                  sngCmsForCalculation = ftnCmToInches(sngCmsAverage)
                  Dim sngCorrectedDistanceFromStart As Single = ftnHysterisesCorrectedDistance(sngCmsForCalculation)

                  Return ftnFwdDR(tmiMove.tbpStartingPose, sngCorrectedDistanceFromStart, False)

               Case TypeOfMove.CURVE

                  Dim sngCmsAverage As Single = (sngCmsFromStartL - sngCmsFromStartR) / 2
                  sngCmsForCalculation = ftnCmToInches(sngCmsAverage)

                  Dim sngCorrectedDistanceFromStart As Single = ftnHysterisesCorrectedDistance(sngCmsForCalculation)

                  Return ftnCurve_DR(tmiMove.tbpStartingPose, sngCorrectedDistanceFromStart, tmiMove.tbpTargetPose, True)

            End Select

            ' Reached for move kinds without a case, such as HALT, where the cached pose stands.
            Return tbpBotPose

         Else
            Return tbpPose
         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnGetPoseFromOdometry :  " & ex.ToString())
         Return tbpBotPose
      End Try

   End Function

   ''' <summary>
   ''' The first parameter is wheel 0 and the second is wheel 1. While a turn or straight move runs,
   ''' only wheel 0 is read and wheel 1 is inferred, which halves the queries. Curves and a stopped
   ''' robot read both wheels.
   ''' </summary>
   Public Sub subGetRawOdometryGBot(ByRef sngCms0 As Single, ByRef sngCms1 As Single)

      Try

         sngCms0 = ftnStepsToCms(ftnSendGBot_CommandTop(4, 0, 29, 0, 0, 0, 0, 0, 0, 4))

         If tmiMoveInfo.boolBotIsMoving Then

            If tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN Then

               ' During a turn both wheels turn the same way, so wheel 1 copies wheel 0.
               sngCms1 = sngCms0

            ElseIf tmiMoveInfo.tomTypeOfMove = TypeOfMove.CURVE Then

               sngCms1 = ftnStepsToCms(ftnSendGBot_CommandTop(4, 1, 29, 0, 0, 0, 0, 0, 0, 4))

            Else

               ' During a straight move the wheels mirror each other, so wheel 1 is the negation
               ' of wheel 0.
               sngCms1 = -sngCms0
            End If

         Else

            sngCms1 = ftnStepsToCms(ftnSendGBot_CommandTop(4, 1, 29, 0, 0, 0, 0, 0, 0, 4))
         End If

         If boolDebugOdometry Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetRawOdometryGBot:  sngCms0 raw       = " & sngCms0 & ":   sngCms1 raw      = " & sngCms1)
         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subGetRawOdometry :  " & ex.ToString())
      End Try

   End Sub

   Public Function ftnHysterisesCorrectedDistance(ByRef sngDistanceFromStart As Single) As Single

      Try
         If tmiMoveInfo.boolCourseCorrection Then
            Return sngDistanceFromStart
         End If

         ' Removes the forward padding while clamping at zero, so a reading smaller than the
         ' padding reports no travel rather than travel in the other direction.
         If sngDistanceFromStart > 0 Then
            Return System.Math.Max(0, sngDistanceFromStart - constGBotFwdHysterises)
         Else
            Return System.Math.Min(0, sngDistanceFromStart + constGBotFwdHysterises)
         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnHysterisesCorrectedDistance :  " & ex.ToString())
      End Try

   End Function

   Public Function ftnHysterisesCorrectedAngle(ByRef sngAngleTraveled As Single) As Single

      Try
         If tmiMoveInfo.boolCourseCorrection Then
            Return sngAngleTraveled
         End If

         If Math.Abs(sngAngleTraveled) < constGBotTurnHysterises Then
            ftnHysterisesCorrectedAngle = 0
         End If

         ' Approximately reverses the padding added in ftnMoveTurn: 31.5 becomes 31.5 - 1 - 0.525
         ' = 29.975, close to the requested 30. The result is clamped so it never changes sign.
         If sngAngleTraveled > 0 Then
            Return System.Math.Max(0, sngAngleTraveled - constGBotTurnHysterises - sngAngleTraveled / sngTurnFudgeFactor)
         Else
            Return System.Math.Min(0, sngAngleTraveled + constGBotTurnHysterises - sngAngleTraveled / sngTurnFudgeFactor)
         End If

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnHysterisesCorrectedAngle :  " & ex.ToString())
      End Try

   End Function

   ''' <summary>
   ''' The intPowerStopped parameter shadows the module-level value. It reaches subSetPower as
   ''' given, without the percent-to-32768 scaling that subMoveCommand applies.
   ''' </summary>
   Private Function ftnStop(strParsedText() As String, intPowerStopped As Integer) As String

      ftnStop = "OK"

      Try
         If boolDebugGBotIF Then
            frmDebug.subWriteLogs(" ftnStop: ")
         End If

         '-------------- Variable initialization

         Dim tmiMoveInfo As typeMoveInfo = ftnGetMoveInfo()

         '---------------- Brake

         ftnSendGBot_CommandTop(5, 0, 64, 137, 0, 0, 0, 0, 0, 0)
         ftnSendGBot_CommandTop(5, 1, 64, 137, 0, 0, 0, 0, 0, 0)

         ' Marks a HALT at the current pose with the in-progress flag set, so pose queries return
         ' the cached pose while the robot settles.
         ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True, sngBotLinearVelocityPlanned)

         subUpdateAll()

         If tmiMoveInfo.boolBotIsMoving Then
            ' Waits one second only if the snapshot says the robot was moving.
            subWait_ms(1000)
         End If

         subSetPower(intPowerStopped)

         subUpdateAll()

         ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, sngBotLinearVelocityPlanned)

      Catch ex As Exception
         ftnStop = ""
         ' The Try block's local is out of scope in Catch, so this clears the module-level flag.
         tmiMoveInfo.boolMoveCommandInProgress = False
         frmDebug.subWriteLogs(" EXCEPTION in ftnStop :  " & ex.ToString())
      End Try

   End Function

   Private Function ftnGetBattery(strParsedText() As String, ByRef strCommand As String) As String

      Try

         ' While a move command is being issued, the last voltage is reported and no query is
         ' sent.
         If tmiMoveInfo.boolMoveCommandInProgress Then

            strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"

         Else

            '      input analog 1 BatteryLevel
            sngBotBatteryVoltage = Val(ftnSendGBot_CommandTop(6, 1, 239, 0, 7, 0, 0, 0, 0, 2)) / 65536 * 16.4

            ' A zero reading is retried once after 15 ms before the voltage is treated as missing.
            If sngBotBatteryVoltage = 0 Then
               System.Threading.Thread.Sleep(15)

               sngBotBatteryVoltage = Val(ftnSendGBot_CommandTop(6, 1, 239, 0, 7, 0, 0, 0, 0, 2)) / 65536 * 16.4
            End If

            If sngBotBatteryVoltage = 0 Then
               strStatusBotVoltage = "   ??   "

               If boolBotConnected Then
                  ' Goes back through ftnGBot_Command as a "play" command, so it is spoken even in
                  ' simulated movement but not after shutdown.
                  ftnGBot_Command("play phrase 'No power'")
               End If
            Else
               strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
            End If

         End If

         Return strStatusBotVoltage
      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnGetBattery :  " & ex.ToString())
         Return ""
      End Try

   End Function

   Private Function ftnGetAnalog(strParsedText() As String, ByRef strCommand As String) As String

      Dim intIndexInput As Byte

      Dim strReturnValue As String = "OK "

      Try
         ' Indices start at the third word. Values 0..7 go to wheel 0, and 8 and above go to wheel
         ' 1 minus 8. "input analog 3 9" therefore queries wheel 0 input 3 and wheel 1 input 1.
         For index As Integer = 2 To UBound(strParsedText)

            ' intIndexInput is a Byte, so a negative value or one above 255 throws. The reply then
            ' holds only the values read before that index.
            intIndexInput = Val(strParsedText(index))

            '          input analog 0-7  Requests the analog value of input number 0..7.
            '        Cmd  Param  Value  Name            Description
            '        239  0..7         Analog_Input_N  Returns N'th analog input. name-value pair form only.

            If intIndexInput < 8 Then
               strReturnValue += (" " & ftnSendGBot_CommandTop(6, 0, 239, 0, intIndexInput, 0, 0, 0, 0, 2).ToString)
            Else
               strReturnValue += (" " & ftnSendGBot_CommandTop(6, 1, 239, 0, intIndexInput - 8, 0, 0, 0, 0, 2).ToString)
            End If

         Next

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnGetAnalog")
      End Try

      Return strReturnValue

   End Function

   Private Function ftnSpeak(strCommand As String) As String

      Try
         ftnSpeak = "OK"
         ' The whole command text, including the leading "play", is passed on.
         subSpeak(strCommand)
      Catch ex As Exception
         ftnSpeak = ""
         frmDebug.subWriteLogs(" EXCEPTION in ftnSpeak")
      End Try

   End Function

   'Velocity is interpreted as mdeg/second.
   Public Sub subSetWheelVelocity(ByRef intVelocityL As UInt32, ByRef intVelocityR As UInt32)

      Try

         '---------------- Mode 2 Set velocity

         ftnSendGBot_CommandTop(8, 0, 17, ftnHiByte(ftnHiWord(intVelocityL)), ftnHiWord(intVelocityL) And 255, ftnHiByte(ftnLoWord(intVelocityL)), ftnLoWord(intVelocityL) And 255, 0, 0, 0)
         ftnSendGBot_CommandTop(8, 1, 17, ftnHiByte(ftnHiWord(intVelocityR)), ftnHiWord(intVelocityR) And 255, ftnHiByte(ftnLoWord(intVelocityR)), ftnLoWord(intVelocityR) And 255, 0, 0, 0)

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subSetWheelVelocity :  " & ex.ToString())
      End Try

   End Sub

   Public Sub subSetPower(intPower As Integer)

      Try
         ' Multiplying an Integer by 1.24 rounds the result back to an Integer. For example, 16384
         ' becomes 20316.
         intPower *= 1.24
         '---------------- Brake power
         ftnSendGBot_CommandTop(6, 1, 64, 145, intPower, 0, 0, 0, 0, 0)
         ftnSendGBot_CommandTop(6, 0, 64, 145, intPower, 0, 0, 0, 0, 0)
      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subSetPower :  " & ex.ToString())
      End Try

   End Sub

   Public Sub subUpdateAll()

      Try

         '---------------- Update all - applies all queued updates
         ftnSendGBot_CommandTop(4, 1, 26, 0, 0, 0, 0, 0, 0, 0)
         ftnSendGBot_CommandTop(4, 0, 26, 0, 0, 0, 0, 0, 0, 0)


      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in subUpdateAll :  " & ex.ToString())
      End Try

   End Sub

   Public Function ftnGetTime(byteWheel As Byte) As UInt32

      Try

         ' On an exception nothing is returned, so the caller gets 0.
         Return ftnSendGBot_CommandTop(4, byteWheel, 62, 0, 0, 0, 0, 0, 0, 4)

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnGetTime :  " & ex.ToString())
      End Try

   End Function

   Public Class GBotMetrics
      ''' <summary>
      ''' The same values appear as literals in ftnCmsToSteps and ftnStepsToCms. Changing one place
      ''' means changing the other.
      ''' </summary>
      Public Const CountsPerRev = 26880           'calibrated
      Public Const WheelPer = 31.3          'calibrated

   End Class

   Public Class GBotDefault
      Public Const Acceleration = 245
      Public Const Deceleration = 245
      Public Const Cycle = 204

   End Class

   Public Function ftnCmsToSteps(sngCms As Single) As Integer

      Try

         ' 31.3 cm maps to 26880 steps. For example, 10 cm gives 8587.9, which rounds to 8588 when
         ' converted to Integer.
         Return sngCms * 26880 / 31.3

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnCmsToSteps :  " & ex.ToString())
      End Try

   End Function

   Public Function ftnStepsToCms(intSteps As Integer) As Single

      Try

         Return intSteps * 31.3 / 26880

      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnStepsToCms :  " & ex.ToString())
      End Try

   End Function

   Public Function ftnLoByte(ByRef intValue As Integer) As Byte
      ftnLoByte = intValue And 255
   End Function

   Public Function ftnHiByte(ByRef intValue As Integer) As Byte

      Try
         ' Callers pass 16-bit words, so the shift leaves the upper byte. A larger value would
         ' overflow Byte, be logged, and return 0.
         Return intValue >> 8
      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnHiByte :  " & ex.ToString())
         frmDebug.subWriteLogs("    intValue :  " & intValue)
      End Try

   End Function

   Public Function ftnLoWord(ByRef intValue As UInt32) As Integer
      ftnLoWord = intValue And &HFFFF&
   End Function

   Public Function ftnHiWord(ByRef intValue As UInt32) As Integer

      Try
         ' The shift on UInt32 is logical, so &HFFFFFF9C gives &HFFFF. Together with ftnLoWord
         ' this splits a 32-bit value for the byte senders above.
         Return intValue >> 16
      Catch ex As Exception
         frmDebug.subWriteLogs(" EXCEPTION in ftnHiWord :  " & ex.ToString())
         frmDebug.subWriteLogs("    intValue :  " & intValue)
      End Try

   End Function

End Module

End Namespace
