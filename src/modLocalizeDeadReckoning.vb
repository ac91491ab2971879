Namespace TorreRio
Module modLocalizeDeadReckoning
  ''' <summary>
  ''' Every branch rebuilds the pose from the global tbpStartingPose rather than from
  ''' tbpEstimatedPose, so each call recomputes from the start of the move instead of compounding
  ''' earlier estimates. tbpEstimatedPose is returned only for move types other than "Turn", "Fwd"
  ''' and "XY".
  ''' </summary>
  Public Function ftnLocalizeUsingDeadReckoning(ByVal tbpEstimatedPose As typeBotPose, _
                                          ByVal sngSensorDelay_seconds As Single, _
                                          ByVal tbpTargetPose As typeBotPose) As typeBotPose
    ' Compute the pose of the bot while moving based on an assumed starting pose, the type of move
    ' the bot was asked to make, and the current amount of time that has elapsed since the move was
    ' launched (minus the Sensor Delay)


    Dim sngElapsedTime, sngExpectedDistanceFromStart, sngExpectedAngleMoved As Single

    Try

      ' Determine the amount of time that the bot has been moving
      sngElapsedTime = Math.Max(0.0F, ftnElapsedTime() - sngSensorDelay_seconds)
      ' Elapsed time has the sensor delay removed, so the estimate refers to the moment the sensor
      ' data was captured rather than the present moment.
      If strTypeOfMove = "Turn" Then
        ' For Turns, compute the amount that the bot has turned since it started the move
        sngExpectedAngleMoved = ftnElapsedAngle(sngElapsedTime)
        ' Update the estimated pose by applying the amount that the bot has turned since it started the move.
        ftnLocalizeUsingDeadReckoning = ftnTurnDR(tbpStartingPose, sngExpectedAngleMoved)
      ElseIf strTypeOfMove = "Fwd" Then
        ' For Forward moves, compute the distance traveled since the bot started the move
        sngExpectedDistanceFromStart = ftnDistanceFromStart(sngElapsedTime)
        ' Update the estimated pose by applying the amount that the bot has moved since it started the move.
        ftnLocalizeUsingDeadReckoning = ftnFwdDR(tbpStartingPose, sngExpectedDistanceFromStart)
      ElseIf strTypeOfMove = "XY" Then
        ' For XY moves, compute the distance traveled since the bot started the move
        sngExpectedDistanceFromStart = ftnDistanceFromStart(sngElapsedTime)
        ' Update the estimated pose by applying the amount that the bot has moved since it started the move.
        ftnLocalizeUsingDeadReckoning = ftnXY_DR(tbpStartingPose, sngExpectedDistanceFromStart, tbpTargetPose, True)
      Else
        ' For any other move, do not use DR
        ftnLocalizeUsingDeadReckoning = tbpEstimatedPose
      End If
    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocalizeUsingDeadReckoning")
    End Try
  End Function

  ''' <summary>
  ''' The same reckoning with the move's own time, starting pose and type of move named: the
  ''' callers pass timeMoveCommandSent, tbpStartingPose and strTypeOfMove, which the reckoning
  ''' above reads itself.
  ''' </summary>
  Public Function ftnLocalizeUsingDeadReckoning(ByVal tbpEstimatedPose As typeBotPose, ByVal sngSensorDelay_seconds As Single, _
                                                ByVal timeMoveSent As Date, ByVal tbpMoveStartingPose As typeBotPose, _
                                                ByVal tbpTargetPose As typeBotPose, ByVal strMoveType As String, _
                                                ByVal boolCalculateUncertainties As Boolean) As typeBotPose
    Return ftnLocalizeUsingDeadReckoning(tbpEstimatedPose, sngSensorDelay_seconds, tbpTargetPose)
  End Function

  ''' <summary>
  ''' Straight-line dead reckoning from the start pose. Displacement is rounded to whole map cells,
  ''' and uncertainty grows in proportion to the distance travelled.
  ''' </summary>
  Public Function ftnFwdDR(ByVal tbpStartingPose As typeBotPose, _
                           ByVal sngDistanceFromStart As Single, _
                           Optional ByVal boolCalculateUncertainties As Boolean = True) As typeBotPose
    ' This routine calculates the approximate current location and orientation of the bot based on the 
    ' assumed starting location and orientation of the bot and the distance it has moved forward in
    ' the current orientation.  It also computes the added uncertainty for the location and orientation.

    Dim intMapUnitsX, intMapUnitsY As Integer
    Dim tbpCurrentPose As New typeBotPose
    Dim sngOrientationRadians As Single
    Dim sngMoveDistanceInMapUnits As Single

    Try

      sngOrientationRadians = modUtilities.ftnDegreeToRadian(tbpStartingPose.Orientation)
      ' Split the distance moved into X and Y map units
      intMapUnitsX = CInt(sngDistanceFromStart * Math.Cos(sngOrientationRadians) / sngGridSize)
      ' Y uses the negated angle, so a heading of 90 degrees decreases Y. Example: heading 90,
      ' distance 50, sngGridSize 5 gives X += 0 and Y += -10.
      intMapUnitsY = CInt(sngDistanceFromStart * Math.Sin(-sngOrientationRadians) / sngGridSize)
      tbpCurrentPose.Orientation = modUtilities.ftnConvertTo360(tbpStartingPose.Orientation)
      tbpCurrentPose = tbpStartingPose

      ' CInt rounds, so a move shorter than half a cell adds nothing. Because the caller always
      ' passes the move's start pose, this rounding does not accumulate across calls.
      tbpCurrentPose.Location.X = tbpCurrentPose.Location.X + intMapUnitsX
      tbpCurrentPose.Location.Y = tbpCurrentPose.Location.Y + intMapUnitsY

      ' Update the Location uncertainty by adding the additional error accumulated due to movement.
      sngMoveDistanceInMapUnits = sngBotMovementAccuracy * sngTenInches
      ' Location uncertainty grows by the cells moved divided by
      ' sngBotMovementAccuracy*sngTenInches. Example: 20 cells with accuracy 2 and sngTenInches 10
      ' adds 1 cell.
      tbpCurrentPose.LocationUncertainty.X = _
            CShort(tbpStartingPose.LocationUncertainty.X + System.Math.Abs(intMapUnitsX / sngMoveDistanceInMapUnits))
      tbpCurrentPose.LocationUncertainty.Y = _
            CShort(tbpStartingPose.LocationUncertainty.Y + System.Math.Abs(intMapUnitsY / sngMoveDistanceInMapUnits))
      ' Orientation uncertainty grows by inches travelled divided by (accuracy*20). Example: 40
      ' inches with accuracy 2 adds 1 degree.
      tbpCurrentPose.OrientationUncertainty = _
        CShort(tbpStartingPose.OrientationUncertainty _
               + System.Math.Abs(ftnMapUnitsToInches(sngDistanceFromStart) / (sngBotMovementAccuracy * 20)))
      ' When uncertainties are not requested, the start pose's uncertainties are kept.
      If Not boolCalculateUncertainties Then
        tbpCurrentPose.LocationUncertainty = tbpStartingPose.LocationUncertainty
        tbpCurrentPose.OrientationUncertainty = tbpStartingPose.OrientationUncertainty
      End If

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnFwdDR")

    End Try

    '
    ' return the current location and orientation of the bot as computed by 
    ' using forward integration
    Return (tbpCurrentPose)

  End Function
  ''' <summary>
  ''' Models an XY move as an arc that turns toward the target, followed by a straight segment along
  ''' which the bot is advanced toward the target.
  ''' </summary>
  Public Function ftnXY_DR(ByVal tbpStartingPose As typeBotPose, _
                           ByVal sngDistanceFromStart As Single, _
                           ByVal tbpTargetPose As typeBotPose, _
                           ByVal boolCalculateUncertainties As Boolean) As typeBotPose
    ' Estimate the new location of the bot after "sngDistanceFromStart" number of 
    ' MapUnits traveled since the start of an XY move.

    ' The input arguments are:
    ' tbpStartingPose - the pose of the bot prior to the move
    ' sngDistanceFromStart - Distance in MapUnits that the bot will have traveled.
    '     This number can be computed by looking at the current time versus the starting
    '     time and figuring out the current velocity and acceleration of the bot.
    ' tbpTargetPose - the pose that the bot is moving to
    ' boolCalculateUncertainties - if true, then add the additional uncertainty to the return tbpCurrentPose

    Dim tbpCurrentPose As typeBotPose
    Dim boolTurnToLeftForTraining As Boolean
    Dim sngTurnAngle, sngTurnRadians As Single


    Try
      tbpCurrentPose = tbpStartingPose
      Dim sngLocationDeltaX_MapUnits As Integer
      Dim sngLocationDeltaY_MapUnits As Integer
      Dim sngMoveDistanceInMapUnits As Single

      ' Assume that we initially turn left to face the correct direction
      boolTurnToLeftForTraining = True

      ' A negative turn angle means a right turn. From here on only its magnitude is used, and the
      ' direction is kept in boolTurnToLeftForTraining.
      sngTurnAngle = modUtilities.ftnTurnAngle(tbpStartingPose, tbpTargetPose.Location)
      If sngTurnAngle < 0 Then
        ' right turn
        boolTurnToLeftForTraining = False
      End If

      sngTurnAngle = System.Math.Abs(sngTurnAngle)
      sngTurnRadians = modUtilities.ftnDegreeToRadian(sngTurnAngle)


      Dim sngDiameterOfTurnCircle As Single
      Dim sngTurnCircumference As Single
      Dim sngTurnFraction As Single


      ' Compute the distance from the start of the turn as a fraction of the circumference of the turn
      sngDiameterOfTurnCircle = sngBotDiameter
      Dim sngDiameterOfTurnCircle_MapUnits As Single = _
        sngDiameterOfTurnCircle / sngGridSize

      ' Arc length is sngBotDiameter in map units times the turn in radians. Example: diameter 30
      ' map units and a 90 degree turn (1.5708 rad) give 47.1.
      sngTurnCircumference = System.Math.Abs(sngDiameterOfTurnCircle_MapUnits * sngTurnRadians)

      sngTurnFraction = 1.0

      ' With a zero turn the arc length is 0, so for any non-negative distance this test is false,
      ' no division happens, and the fraction stays 1 (straight segment only).
      If (sngDistanceFromStart < sngTurnCircumference) Then
        ' Example: 23.55 travelled of a 47.1 arc gives 0.5, so only half the turn angle is
        ' applied.
        sngTurnFraction = sngDistanceFromStart / sngTurnCircumference
      End If


      Dim sngTurnAngleReduced, sngTurnRadiansReduced As Single
      ' Allow for the fact that the bot has not moved the entire distance
      sngTurnAngleReduced = sngTurnAngle * sngTurnFraction
      sngTurnRadiansReduced = sngTurnRadians * sngTurnFraction

      Dim sngOrientationRadians As Single
      sngOrientationRadians = modUtilities.ftnConvertTo180(modUtilities.ftnDegreeToRadian(tbpCurrentPose.Orientation))

      ' Determine the final location and orientation of the bot
      If boolTurnToLeftForTraining = False Then   ' right turn
        tbpCurrentPose.Location.X = _
          CShort(tbpStartingPose.Location.X + _
          sngDiameterOfTurnCircle_MapUnits _
          * (System.Math.Sin(sngOrientationRadians) _
           + System.Math.Sin(sngTurnRadiansReduced - sngOrientationRadians)))
        tbpCurrentPose.Location.Y = _
          CShort(tbpStartingPose.Location.Y + _
          sngDiameterOfTurnCircle_MapUnits _
          * (System.Math.Cos(sngOrientationRadians) _
           - System.Math.Cos(-sngTurnRadiansReduced + sngOrientationRadians)))

        tbpCurrentPose.Orientation = _
             CShort(modUtilities.ftnConvertTo360(tbpStartingPose.Orientation - sngTurnAngleReduced))

      Else
        ' Turning left.
        Dim tmcCenterOfCircle As typeMapCoordinate
        ' For a left turn, the arc centre is placed 90 degrees to the left of the start heading,
        ' and the position is then taken on that circle. 3.14159 approximates pi.
        tmcCenterOfCircle = modUtilities.ftnLocationFromEstimatedPose(tbpStartingPose, 90.0, sngDiameterOfTurnCircle_MapUnits)

        tbpCurrentPose.Location.X = _
           CShort(tmcCenterOfCircle.X - sngDiameterOfTurnCircle_MapUnits _
           * System.Math.Sin(sngOrientationRadians + sngTurnRadiansReduced - 3.14159))
        tbpCurrentPose.Location.Y = _
           CShort(tmcCenterOfCircle.Y - sngDiameterOfTurnCircle_MapUnits _
           * System.Math.Cos(sngOrientationRadians + sngTurnRadiansReduced - 3.14159))

        tbpCurrentPose.Orientation = _
             CShort(modUtilities.ftnConvertTo360(tbpStartingPose.Orientation + sngTurnAngleReduced))
      End If

      ' At the end point, which should be where the bot is pointing in the proper direction, 
      ' re-aim the bot directly at the target pose.
      ' We just need to make sure that we have yet to travel the end of the arc length.
      ' Update the new pose to be directly aimed at the target
      If sngTurnFraction >= 1.0 Then
        ' Bot has completed turn for the arc length, so aim it directly at the target
        tbpCurrentPose.Orientation = _
             CShort(modUtilities.ftnP1ToP2Angle(tbpCurrentPose.Location, tbpTargetPose.Location))
        ' Now we need to know how far it has gone along the final line segment
        Dim sngDistanceExpected As Single

        ' Advances along the new heading by the distance travelled past the arc, capped at the
        ' remaining distance to the target, so the estimate never passes the target.
        sngDistanceExpected = modUtilities.ftnDistanceBetweenLocations(tbpCurrentPose.Location, tbpTargetPose.Location)
        ' Reduce DistanceExpected as the bot moves along the final line segment
        tbpCurrentPose.Location = modUtilities.ftnLocationFromEstimatedPose(tbpCurrentPose, 0, _
                                                 Math.Min(sngDistanceFromStart - sngTurnCircumference, sngDistanceExpected))
      End If


      ' When uncertainties are not requested, the returned pose keeps the start pose's
      ' uncertainties.
      If boolCalculateUncertainties = True Then
        ' Update the Location uncertainty by adding the additional error accumulated due to movement.
        sngLocationDeltaX_MapUnits = CShort(tbpCurrentPose.Location.X - tbpStartingPose.Location.X)
        sngLocationDeltaY_MapUnits = CShort(tbpCurrentPose.Location.Y - tbpStartingPose.Location.Y)

        sngMoveDistanceInMapUnits = _
          sngBotMovementAccuracy * sngTenInches
        tbpCurrentPose.LocationUncertainty.X = _
            CShort(tbpStartingPose.LocationUncertainty.X + _
                System.Math.Abs(sngLocationDeltaX_MapUnits _
                / sngMoveDistanceInMapUnits))
        tbpCurrentPose.LocationUncertainty.Y = _
            CShort(tbpStartingPose.LocationUncertainty.Y + _
               System.Math.Abs(sngLocationDeltaY_MapUnits _
               / sngMoveDistanceInMapUnits))
        ' Orientation uncertainty has a floor of 16 degrees, and growth per call is capped at 8.
        ' Example: start 10, turn 90, accuracy 2 gives 10 + 5.6 = 15.6, which is raised to 16.
        tbpCurrentPose.OrientationUncertainty = _
            CShort(System.Math.Max(16.0, _
              tbpStartingPose.OrientationUncertainty + _
            System.Math.Min(System.Math.Abs(sngTurnAngle) _
            / (sngBotMovementAccuracy * 8), 8)))
        ' Once the estimate reaches the target cell, the target's orientation is adopted. This
        ' happens only inside the uncertainty branch.
        If modUtilities.ftnMapLocationsEqual(tbpCurrentPose.Location, tbpTargetPose.Location) = True Then
          tbpCurrentPose.Orientation = tbpTargetPose.Orientation
        End If

      End If

    Catch ex As Exception

      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnXY_DR")

    End Try

    Return tbpCurrentPose

  End Function

  ''' <summary>
  ''' Changes only the heading and uncertainties. Location stays at the start pose's location.
  ''' </summary>
  Public Function ftnTurnDR(ByVal tbpStartingPose As typeBotPose, _
                            ByVal sngTurnAngle As Single, _
                            Optional ByVal boolCalculateUncertainties As Boolean = True) As typeBotPose
    ' This computes the current pose of the bot for a turn
    ' based upon measured data and an assumed starting location
    '
    ' sngTurnAngle = the amount to turn relative to the Orientation of the bot
    '
    ' The orientation and location uncertainties are increased while the bot is turning

    Dim tbpCurrentPose As typeBotPose
    Dim sngDeltaOrientation As Single
    Dim sngMapUnitsUncertainty As Single

    Try

      tbpCurrentPose = tbpStartingPose
      sngDeltaOrientation = sngTurnAngle

      ' Adjust the Bots Orientation
      tbpCurrentPose.Orientation = modUtilities.ftnConvertTo360(tbpStartingPose.Orientation + sngDeltaOrientation)
      ' Growth is based on the turn folded into ±180. Example: a 90 degree turn with accuracy 2
      ' adds 2.25, and CShort then rounds the sum.
      tbpCurrentPose.OrientationUncertainty = _
        CShort(tbpCurrentPose.OrientationUncertainty _
               + System.Math.Abs(modUtilities.ftnConvertTo180(sngDeltaOrientation) / (sngBotMovementAccuracy * 20)))

      ' Update the Location Uncertainty by increasing the location uncertainty
      ' while the bot is turning


      sngMapUnitsUncertainty = sngOneInch / sngGridSize


      ' Every call adds one inch, in map units, to each location uncertainty, whatever the turn
      ' angle. Because the start pose is passed in again each time, this does not compound within
      ' one move.
      tbpCurrentPose.LocationUncertainty.X = CSng(tbpCurrentPose.LocationUncertainty.X + sngMapUnitsUncertainty)
      tbpCurrentPose.LocationUncertainty.Y = CSng(tbpCurrentPose.LocationUncertainty.Y + sngMapUnitsUncertainty)
      If Not boolCalculateUncertainties Then
        tbpCurrentPose.LocationUncertainty = tbpStartingPose.LocationUncertainty
        tbpCurrentPose.OrientationUncertainty = tbpStartingPose.OrientationUncertainty
      End If

    Catch ex As Exception

      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnTurnDR")

    End Try

    Return tbpCurrentPose
  End Function

  ''' <summary>
  ''' Pose after sngDistanceFromStart map units along the arc from the start pose to the target
  ''' pose's location (subDeriveCurveVariables). The arc is never followed past the target.
  ''' </summary>
  Public Function ftnCurve_DR(ByVal tbpStartingPose As typeBotPose, ByVal sngDistanceFromStart As Single, _
                              ByVal tbpTargetPose As typeBotPose, ByVal boolCalculateUncertainties As Boolean) As typeBotPose
    Dim sngRadius, sngCentralAngle, sngArcLength As Single
    Dim boolClockwise As Boolean
    Dim tmcCenterOfRotation As typeMapCoordinate
    subDeriveCurveVariables(tbpStartingPose, tbpTargetPose, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength)
    ' A radius past 500 is a straight line.
    If sngRadius > 500 Or sngArcLength = 0 Then Return ftnFwdDR(tbpStartingPose, sngDistanceFromStart, boolCalculateUncertainties)
    Dim sngTurned As Single = sngCentralAngle * Math.Min(Math.Abs(sngDistanceFromStart), sngArcLength) / sngArcLength
    If boolClockwise Then sngTurned = -sngTurned
    ' The bot keeps its place on the circle: its bearing from the centre turns with its heading.
    Dim sngBearing As Single = ftnDegreeToRadian(ftnP1ToP2Angle(tmcCenterOfRotation, tbpStartingPose.Location) + sngTurned)
    ftnCurve_DR = ftnTurnDR(tbpStartingPose, sngTurned, boolCalculateUncertainties)
    ftnCurve_DR.Location.X = CShort(tmcCenterOfRotation.X + sngRadius / sngGridSize * Math.Cos(sngBearing))
    ftnCurve_DR.Location.Y = CShort(tmcCenterOfRotation.Y - sngRadius / sngGridSize * Math.Sin(sngBearing))
    If boolCalculateUncertainties Then
      ftnCurve_DR.LocationUncertainty = ftnFwdDR(tbpStartingPose, sngDistanceFromStart, True).LocationUncertainty
    End If
  End Function

  ''' <summary>
  ''' Degrees turned (TURN) or map units travelled (FWD, CURVE) sngElapsedTime seconds after a
  ''' move from rest: a constant acceleration up to the bot's speed, then that speed, never past
  ''' the commanded amount. A course correction starts already at speed. The sign is that of the
  ''' commanded move.
  ''' </summary>
  Public Function ftnDistanceTravelled(ByVal tbpStartingPose As typeBotPose, ByVal tbpTargetPose As typeBotPose, ByVal sngElapsedTime As Single, _
                                       ByVal tomTypeOfMove As TypeOfMove, ByVal boolCourseCorrection As Boolean) As Single
    Dim sngCommanded, sngVelocity, sngAcceleration, sngTravelled As Single
    If tomTypeOfMove = TypeOfMove.TURN Then
      sngCommanded = ftnAngleDifference(CSng(tbpTargetPose.Orientation), CSng(tbpStartingPose.Orientation))
      sngVelocity = sngBotAngularVelocity
      sngAcceleration = sngBotAngularAcceleration
    Else
      sngCommanded = ftnDistanceCommanded(tbpStartingPose, tbpTargetPose)
      If tomTypeOfMove = TypeOfMove.CURVE Then
        Dim sngRadius, sngCentralAngle As Single, boolClockwise As Boolean, tmcCenterOfRotation As typeMapCoordinate
        subDeriveCurveVariables(tbpStartingPose, tbpTargetPose, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngCommanded)
      End If
      sngVelocity = ftnCmToMapUnits(sngBotLinearVelocity)
      sngAcceleration = ftnCmToMapUnits(sngBotLinearAcceleration)
    End If
    sngElapsedTime = Math.Max(sngElapsedTime, 0)
    If boolCourseCorrection Then
      sngTravelled = sngVelocity * sngElapsedTime
    ElseIf sngElapsedTime < sngVelocity / sngAcceleration Then
      sngTravelled = sngAcceleration * sngElapsedTime * sngElapsedTime / 2
    Else
      sngTravelled = sngVelocity * sngVelocity / (2 * sngAcceleration) + sngVelocity * (sngElapsedTime - sngVelocity / sngAcceleration)
    End If
    Return Math.Sign(sngCommanded) * Math.Min(sngTravelled, Math.Abs(sngCommanded))
  End Function

  ''' <summary>
  ''' Dead reckoning of the move under way (tmiMoveInfo), from the given starting pose, for the
  ''' time since the command was sent less the sensor delay. Outside a move the pose is returned.
  ''' </summary>
  Public Function ftnLocalizeUsingDeadReckoning(ByVal tbpStartingPose As typeBotPose, ByVal sngSensorDelay_seconds As Single, _
                                                ByVal boolCalculateUncertainties As Boolean) As typeBotPose
    Dim tmiMove As typeMoveInfo = ftnGetMoveInfo()
    Dim sngTravelled As Single = ftnDistanceTravelled(tmiMove.tbpStartingPose, tmiMove.tbpTargetPose, ftnElapsedTimeS() - sngSensorDelay_seconds, tmiMove.tomTypeOfMove, tmiMove.boolCourseCorrection)
    Select Case tmiMove.tomTypeOfMove
      Case TypeOfMove.TURN
        Return ftnTurnDR(tbpStartingPose, sngTravelled, boolCalculateUncertainties)
      Case TypeOfMove.FWD
        Return ftnFwdDR(tbpStartingPose, sngTravelled, boolCalculateUncertainties)
      Case TypeOfMove.CURVE
        Return ftnCurve_DR(tbpStartingPose, sngTravelled, tmiMove.tbpTargetPose, boolCalculateUncertainties)
      Case Else
        Return tbpStartingPose
    End Select
  End Function
  ''' <summary>
  ''' Seconds since the given time.
  ''' </summary>
  Public Function ftnElapsedTime(ByVal timeStart As Date) As Single
    Return CSng(Now.Subtract(timeStart).TotalSeconds)
  End Function

  ''' <summary>
  ''' Seconds since timeMoveCommandSent, minus sngStartOfMoveDelay milliseconds. Example: 1700 ms
  ''' minus 200 gives 1.5 s.
  ''' </summary>
  Public Function ftnElapsedTime() As Single
    ' Compute the time from the start of the move to the current time (in seconds)
    ' Deducts the expected start up time versus the actual time required to get the bot started.

    Dim timeSpanSinceStartOfMove As TimeSpan
    Dim sngElapsedTime As Single

    Try

      timeSpanSinceStartOfMove = Now.Subtract(timeMoveCommandSent)
      sngElapsedTime = _
              CSng((Convert.ToSingle(timeSpanSinceStartOfMove.TotalMilliseconds.ToString) _
              - sngStartOfMoveDelay) * 0.001)

      ' Before the start-up delay has passed, the bot is treated as not yet moving.
      If sngElapsedTime < 0.0 Then
        sngElapsedTime = 0.0
      End If

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnElapsedTime")
    End Try

    Return sngElapsedTime

  End Function
  ''' <summary>
  ''' Trapezoid-style profile: 0.5*a*t² while accelerating, then the acceleration distance plus
  ''' cruise velocity times the remaining time. The result is capped at the commanded distance and
  ''' takes the sign of that command.
  ''' </summary>
  Public Function ftnDistanceFromStart(ByVal sngElapsedTime As Single) As Single
    ' Input value sngElapsedTime is in seconds

    ' This section is used by the current pose estimation engine to determine the approximate position
    ' of the bot.  This is done between locate commands while the bot is moving and Kinect does not 
    ' give good locate data. 
    ' It provides an estimate of the approximate distance traveled from the starting point.
    '
    '     Accel up occurs from 0 to sngBotAccelTimeSeconds
    '     Steady state velocity continues from sngBotAccelTimeSeconds until sngDistanceToMoveMapUnits - sngBotAccelTime*sngBotVelocity
    '     Cruising velocity continues until sngDistanceToMoveMapUnits is reached

    Dim sngDistanceMapUnits, sngDistanceCommandedCm As Single

    Try

      sngDistanceCommandedCm = modUtilities.ftnDistanceCommanded(tbpStartingPose, tbpTargetPoseGlobal)
      If strTypeOfMove = "XY" Then
        Dim test As Single
        test = modUtilities.ftnTurnAngle(tbpStartingPose, tbpTargetPoseGlobal.Location)
        ' For XY moves the cap is twice the commanded distance. ftnXY_DR still stops the estimate
        ' at the target through its own Math.Min.
        sngDistanceCommandedCm = sngDistanceCommandedCm * 2
      End If


      If sngElapsedTime > If(strTypeOfMove = "XY", sngBotLinearAccelerationTimeXY, sngBotLinearAccelerationTime) Then
        If strTypeOfMove = "XY" Then
          sngDistanceMapUnits = sngBotLinearAccelerationDistanceXY + _
                                  modUtilities.ftnCmToMapUnits((sngElapsedTime - sngBotLinearAccelerationTimeXY) * sngBotLinearVelocityXY)
        Else
          sngDistanceMapUnits = sngBotLinearAccelerationDistance + _
                                  modUtilities.ftnCmToMapUnits((sngElapsedTime - sngBotLinearAccelerationTime) * sngBotLinearVelocity)
        End If
      Else
        If strTypeOfMove = "XY" Then
          ' Example: acceleration 20 and t = 0.5 s give 2.5 before conversion to map units.
          sngDistanceMapUnits = modUtilities.ftnCmToMapUnits(sngBotLinearAcceleration * sngElapsedTime * sngElapsedTime * 0.5)
        Else
          sngDistanceMapUnits = modUtilities.ftnCmToMapUnits(sngBotLinearAcceleration * sngElapsedTime * sngElapsedTime * 0.5)
        End If
      End If

      ' Don't let the distance go negative
      If sngDistanceMapUnits < 0 Then
        sngDistanceMapUnits = 0
      End If

      ' Don't let the distance go farther than the commanded distance
      If sngDistanceMapUnits > Math.Abs(sngDistanceCommandedCm) Then
        sngDistanceMapUnits = Math.Abs(sngDistanceCommandedCm)
      End If

      ' Make sure that we know the bot is moving backwards if necessary
      If sngDistanceCommandedCm < 0 Then
        ' A negative commanded distance makes the result negative, which gives a reverse move.
        sngDistanceMapUnits = -sngDistanceMapUnits
      End If

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnDistanceFromStart")
    End Try

    Return sngDistanceMapUnits

  End Function

  ''' <summary>
  ''' Same profile as ftnDistanceFromStart, in degrees. It reads the globals tbpTargetPoseGlobal and
  ''' tbpStartingPose, so both must describe the current move before this is called.
  ''' </summary>
  Public Function ftnElapsedAngle(ByVal sngElapsedTime As Single) As Single


    ' This section is used by the current pose estimation engine to determine the approximate position
    ' of the bot.  This is done in between locate commands while the bot is moving and Kinect does not 
    ' give good locate data. 

    ' It provides an estimate of the approximate angle turned from the starting point (returned in degrees).
    '
    ' sngElapsedAngleMoved contains the angle moved since the start of the move
    '     Accel up occurs from 0 to sngBotAccelTimeSeconds
    '     Steady state velocity continues from sngBotAccelTimeSeconds until sngDistanceToMoveDegrees - sngBotAccelTime*sngBotVelocity
    '     Cruising velocity continues until sngDistanceToMoveDegrees is reached

    Dim sngAngleCommanded, sngElapsedAngleMoved As Single

    Try

      sngAngleCommanded = modUtilities.ftnAngleDifference(tbpTargetPoseGlobal.Orientation, tbpStartingPose.Orientation)


      If sngElapsedTime > sngBotAngularAccelerationTime Then
        sngElapsedAngleMoved = _
            sngBotAngularAccelerationDistance + _
            (sngElapsedTime - sngBotAngularAccelerationTime) _
            * sngBotAngularVelocity
      Else
        sngElapsedAngleMoved = _
            sngBotAngularAcceleration * sngElapsedTime * sngElapsedTime * 0.5
      End If

      ' Don't let the angle go negative
      If sngElapsedAngleMoved < 0 Then
        sngElapsedAngleMoved = 0
      End If

      ' Don't let the angle go farther than the commanded angle
      If sngElapsedAngleMoved > Math.Abs(sngAngleCommanded) Then
        sngElapsedAngleMoved = Math.Abs(sngAngleCommanded)
      End If

      ' Make sure that we know the bot is moving backwards if necessary
      If sngAngleCommanded < 0 Then
        ' Example: a command of -90 with a profile value of 30 returns -30, which ftnTurnDR adds
        ' to the start heading.
        sngElapsedAngleMoved = -sngElapsedAngleMoved
      End If

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnElapsedAngle")
    End Try

    Return sngElapsedAngleMoved

  End Function

End Module
End Namespace
