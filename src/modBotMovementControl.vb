' Drives the robot by turning forward, turn, X/Y and stop requests into text move commands, sends
' them through ftnExecuteMove, and returns a pose built from dead reckoning, odometry and a
' communication-error check. When boolSimulatedMovement is set, ftnSimulatedExecuteMove moves the
' drawn bot instead. Each move entry point takes the current estimated pose and returns an updated
' one. Module-wide globals such as tbpStartingPose, tbpTargetPoseGlobal, strTypeOfMove and
' boolBotIsMoving carry a move from the entry functions into ftnExecuteMove and on to
' localization. subInitializeDrivingControl resets the counters and flags these functions read,
' and ftnPostMovement takes a finished move's pose through compass or full localization,
' collision, stuck and lost recovery, and path replanning.
Option Strict Off
Option Explicit On


Namespace TorreRio
Module modBotMovementControl


    ''' <summary>
    ''' Counts turns since the last forward or XY command; ftnBotTurn uses it to refuse a third
    ''' restricted turn in a row, and ftnLocalizationNeeded uses it to choose between its three-move
    ''' and ten-move rules.
    ''' </summary>
    Private intConsecutiveTurnCounter As Short = 0
    ''' <summary>
    ''' Set True by the stop branch and by a course-correction command, cleared when a normal move
    ''' starts and at the end of a stop; the normal move path reads it after its command returns to
    ''' decide whether the odometry pose replaces the dead-reckoned one.
    ''' </summary>
    Private boolCourseCorrected As Boolean = False
    ''' <summary>
    ''' Where the last localization that lowered uncertainty left the bot, or the pose given at
    ''' initialization; ftnLocalizationNeeded forces localization once the estimate is more than six
    ''' inches from it.
    ''' </summary>
    Private tmcLastLocalizedPosition As modPublicDeclarations.typeMapCoordinate


#Region "Drive Top"

    Public Sub subInitializeDrivingControl(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose)
        'Perform initialization that must be completed before a series of moves begins

        If Not boolDrivingToDestination Then

            ' Runs only when no drive to a destination is under way, so a call made mid-drive
            ' leaves the counters and recorded position untouched.
            intCollisions = 0
            boolBotIsMoving = False
            subRecalculateBotSpeeds()
            ' A confirmed pose keeps ftnLocalizationNeeded's collision rule from firing on the
            ' first moves.
            boolPoseConfirmedAfterCollision = True
            tmcLastLocalizedPosition = tbpEstimatedPose.Location
            intMovementsSinceLocalization = 0

            ftnLocalizeUsingOdometry(tbpEstimatedPose, tbpStartingPose)
            intConsecutiveTurnCounter = 0

        End If 'Not boolDrivingToDestination


    End Sub

#End Region

#Region " Octomove / Micro Move "
    '-------------------------------------------------------------------------------------
    '   Make Micro Moves
    '-------------------------------------------------------------------------------------
    'The following three functions, ftnBotFwd(), ftnBotTurn(), and ftnBotXY() represent the 3
    ' public types of move that are commonly used.  These functions will test that the requested
    ' command can be completed. For instance, ftnBotXY will check whether the requested coordinates
    ' are too close to be reachable before proceeding.  Depending upon the result of this testing
    ' routine, an alternate COMMAND is sent to the bot for execution. The three public functions
    ' represent the entrance points for three types of move.  All execute their commands through the
    ' ftnExecuteMove() function

    ''' <summary>
    ''' intPower is the percent of motor power that holds the stopped bot, intPowerStopped when it
    ''' is not given.
    ''' </summary>
    Public Function ftnBotStop( _
            ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
            Optional ByVal intPower As Integer = -1) _
            As modPublicDeclarations.typeBotPose
        Try
            strStatusDriving = intDrivingSequenceNumber & " : Stop: "
            frmTorreRioTop.subUpdateStatusLine()
            ' This dead-reckoned pose is the result only until ftnExecuteMove below replaces it.
            ftnBotStop = ftnLocalizeUsingDeadReckoning(tbpEstimatedPose, 0, tbpTargetPoseGlobal)
            ' The "stop" move type routes ftnExecuteMove into its stop branch, which sends the
            ' command, localizes and widens the uncertainty.
            strTypeOfMove = "stop"
            ' A negative intPower, including the default -1, falls back to intPowerStopped: with
            ' intPowerStopped 30 the command is "stop 30", while intPower 0 sends "stop 0".
            ftnBotStop = ftnExecuteMove(tbpEstimatedPose, "stop " & If(intPower < 0, intPowerStopped, intPower), tbpEstimatedPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnBotStop")
        End Try
    End Function ' ftnBotStop

    ''' <summary>
    ''' Stores the target globally first because ftnBotStop dead-reckons toward tbpTargetPoseGlobal;
    ''' the power is the default intPowerStopped.
    ''' </summary>
    Public Function ftnBotStop(ByVal tbpEstimatedPose As typeBotPose, ByVal tbpTargetPose As typeBotPose) As typeBotPose
        tbpTargetPoseGlobal = tbpTargetPose
        Return ftnBotStop(tbpEstimatedPose)
    End Function

    ''' <summary>
    ''' Moves straight by sngDistance inches, backwards when it is negative.
    ''' </summary>
    Public Function ftnBotFwdDistance(ByVal tbpEstimatedPose As typeBotPose, ByVal sngDistance As Single) As typeBotPose
        Dim tbpTargetPose As typeBotPose = tbpEstimatedPose
        ' The target keeps the current orientation and only its location moves along heading
        ' offset 0; ftnBotFwd then derives the signed distance back from the two poses.
        tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, ftnInchesToMapUnits(sngDistance))
        Return ftnBotFwd(tbpEstimatedPose, tbpTargetPose)
    End Function

    Public Function ftnBotTurnToOrientation(ByVal tbpEstimatedPose As typeBotPose, ByVal sngOrientation As Single) As typeBotPose
        Dim tbpTargetPose As typeBotPose = tbpEstimatedPose
        ' The heading is normalized before ftnBotTurn computes the angle; passing False exempts
        ' this turn from the two-turn limit, though it still adds to intConsecutiveTurnCounter.
        tbpTargetPose.Orientation = ftnConvertTo360(sngOrientation)
        Return ftnBotTurn(tbpEstimatedPose, False, tbpTargetPose)
    End Function

    Public Function ftnBotFwd( _
            ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
            ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) _
            As modPublicDeclarations.typeBotPose 'returns the bot pose as computed by the driving modules

        'MOVE FORWARD Function

        'The distance to move is computed from the estimated and target poses.
        '    A positive value represents a request to move FORWARD for the specified distance
        '    A negative value represents a request to move BACKWARD for the specified distance

        Try
            strTypeOfMove = "Fwd"
            Dim sngDist As Single
            sngDist = ftnDistanceCommanded(tbpEstimatedPose, tbpTargetPose)

            ' A zero distance is replaced by sngTwoInches forward, with the target recomputed to
            ' match, and logged as a path failure.
            If sngDist = 0 Then
                sngDist = sngTwoInches
                tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngDist)
                frmDebug.subWriteLogs(Drawing.Color.Red, CStr(Now) & " ***** Path Failure:  Fwd 2 commanded ***************************")
            ElseIf sngDist > sngMaxTravel Then
                sngDist = sngMaxTravel
                tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngDist)
            End If

            ' A forward command ends any run of turns, so the next restricted turn is allowed
            ' again.
            intConsecutiveTurnCounter = 0
            ' Any unit setting other than "inch" sends the distance with a "cm" suffix.
            If strUnits = "inch" Then
                Return ftnExecuteMove(tbpEstimatedPose, "move " & sngDist & " i", tbpTargetPose)
            Else
                Return ftnExecuteMove(tbpEstimatedPose, "move " & sngDist & " cm", tbpTargetPose)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnBotFwd")
        End Try
    End Function ' ftnBotFwd


    Public Function ftnBotXY( _
            ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
            ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) _
            As modPublicDeclarations.typeBotPose 'returns the bot pose as computed by the driving modules

        'MOVE as described by X & Y Function

        'This function receives the target pose which represents the desired destination for a one command
        ' move to be executed.

        Try
            strTypeOfMove = "XY"
            Dim tmcVectorXY As modPublicDeclarations.typeMapCoordinate
            ' The X/Y offsets sent to the bot come from ftnFindXY_Parameters, while the range
            ' checks below use the straight-line distance between the poses.
            tmcVectorXY = ftnFindXY_Parameters(tbpEstimatedPose, tbpTargetPose)

            Dim sngDist As Single
            sngDist = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)


            ' A zero-length XY request becomes a two-inch forward nudge through ftnBotFwd.
            If sngDist = 0 Then
                frmDebug.subWriteLogs(Drawing.Color.Red, CStr(Now) & " ***** Path Failure - move XY:  move  2  i commanded ***************************")
                tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngTwoInches)
                Return ftnBotFwd(tbpEstimatedPose, tbpTargetPose)
            ElseIf sngDist > sngMaxTravel Then
                ' A point beyond sngMaxTravel is not sent as one XY command; the bot instead turns
                ' toward the target pose's orientation under the consecutive-turn limit.
                Return ftnBotTurn(tbpEstimatedPose, True, tbpTargetPose)
            End If

            ' Resetting here means an XY move, like a forward move, ends a run of turns.
            intConsecutiveTurnCounter = 0
            If strUnits = "inch" Then
                ' Int rounds toward negative infinity, so offsets 10.7 and -3.2 are sent as 10 and
                ' -4.
                Return ftnExecuteMove(tbpEstimatedPose, "move X " & Int(tmcVectorXY.X) & " Y " & Int(tmcVectorXY.Y) & " i", tbpTargetPose)
            Else   'assume cm
                Return ftnExecuteMove(tbpEstimatedPose, "move X " & Int(tmcVectorXY.X) & " Y " & Int(tmcVectorXY.Y) & " cm", tbpTargetPose)
            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnBotXY")
        End Try
    End Function ' ftnBotXY

    Public Function ftnBotTurn( _
            ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
            ByVal boolRestrictConsecutiveTurns As Boolean, _
            ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) _
            As modPublicDeclarations.typeBotPose

        'TURN X Degrees Function

        'This function computes a signed turn angle in degrees from the two poses.  It then executes that
        ' move
        Try
            Dim strCommand As String

            strTypeOfMove = "Turn"
            'resrict consecutive turns to no more than 2
            If boolRestrictConsecutiveTurns And intConsecutiveTurnCounter >= 2 Then
                ' With the limit on and two turns already counted, a third turn becomes a two-inch
                ' forward move, which also resets the counter inside ftnBotFwd.
                strTypeOfMove = "Fwd"
                frmDebug.subWriteLogs(Drawing.Color.Red, CStr(Now) & " *********** Too many consecutive Turns - Moving forward instead ***************************")

                ' The target is rebuilt from the current pose so the replacement move keeps the
                ' present heading.
                tbpTargetPose = tbpEstimatedPose
                tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngTwoInches)
                Return ftnBotFwd(tbpEstimatedPose, tbpTargetPose)
            End If


            Dim sngTurnAngle As Single
            sngTurnAngle = ftnAngleDifference(tbpTargetPose.Orientation, tbpEstimatedPose.Orientation)
            ' Only turns beyond 135 degrees either way get the tail check, which may swap the turn
            ' for the one going the other way round, e.g. -150 becoming 210.
            If Math.Abs(sngTurnAngle) > 135 Then
                sngTurnAngle = ftnTurnWithoutHittingTail(tbpEstimatedPose, sngTurnAngle)
            End If

            ' The signed angle is sent as is and may exceed 180 in size after the tail check, e.g.
            ' "move -210 degrees".
            strCommand = "move " & CStr(sngTurnAngle) & " degrees"
            ftnBotTurn = ftnExecuteMove(tbpEstimatedPose, strCommand, tbpTargetPose)
            ' Counted after ftnExecuteMove returns, so restricted and unrestricted turns both add
            ' to the run.
            intConsecutiveTurnCounter = intConsecutiveTurnCounter + 1

        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnBotTurn")
        End Try
    End Function ' ftnBotTurn

    ''' <summary>
    ''' Returns the requested angle or its opposite-direction equivalent, deciding from occupancy
    ''' tests for intBestParticle behind and beside the bot.
    ''' </summary>
    Public Function ftnTurnWithoutHittingTail(ByVal tbpEstimatedPose As typeBotPose, ByVal sngTurnAngle As Single) As Single
        Try
            ' Seeding the result with the input means an exception part-way through still returns
            ' the original angle.
            ftnTurnWithoutHittingTail = sngTurnAngle
            Dim bolObstacleFoundForward As Boolean = False
            Dim bolObstacleFoundBackward As Boolean = False
            Dim bolTailClear As Boolean = False
            Dim sngTailAngle As Single
            Dim tmcWall As typeMapCoordinate

            sngTailAngle = ftnConvertTo360(tbpEstimatedPose.Orientation - 180)
            ' The first probe point lies sngBotRadius straight behind the bot, at the heading
            ' minus 180 normalized to 0-360.
            tmcWall = ftnLocationFromLocation(tbpEstimatedPose.Location, sngTailAngle, sngBotRadius)

            ' bolTailClear is True when that cell is occupied; the side scan runs only when it is
            ' False, otherwise the angle comes back unchanged.
            bolTailClear = boolOccupiedCell(intBestParticle, tmcWall.X, tmcWall.Y)
            If Not bolTailClear Then
                'Tail is clear, check if turn direction would cause the side of the bot to hit obstructions
                Dim sngDist As Single
                sngDist = sngBotRadius
                ' Probes at offsets 90 and -90 from the heading, from sngBotRadius outward in
                ' sngTwoInches steps, stopping at the first step where either side is occupied or
                ' once the distance reaches sngBotRadius plus sngSixInches, so both flags describe
                ' the same probe distance.
                Do Until bolObstacleFoundForward Or bolObstacleFoundBackward Or sngDist >= (sngBotRadius + sngSixInches)
                    tmcWall = ftnLocationFromEstimatedPose(tbpEstimatedPose, 90, sngDist)
                    bolObstacleFoundForward = boolOccupiedCell(intBestParticle, tmcWall.X, tmcWall.Y)
                    tmcWall = ftnLocationFromEstimatedPose(tbpEstimatedPose, -90, sngDist)
                    bolObstacleFoundBackward = boolOccupiedCell(intBestParticle, tmcWall.X, tmcWall.Y)
                    sngDist = sngDist + sngTwoInches
                Loop

                ' An obstacle only on the 90 side turns a negative angle into its positive
                ' equivalent (-150 to 210); one only on the -90 side turns a positive angle
                ' negative (150 to -210); obstacles on both sides or neither leave the angle as it
                ' is.
                If bolObstacleFoundForward And Not bolObstacleFoundBackward And sngTurnAngle < 0 Then
                    'don't let the tail hit on an obstacle comming up from behind
                    ftnTurnWithoutHittingTail = 360 + sngTurnAngle
                ElseIf bolObstacleFoundBackward And Not bolObstacleFoundForward And sngTurnAngle > 0 Then
                    'don't let the tail hit on an obstacle comming up from behind
                    ftnTurnWithoutHittingTail = -(360 - sngTurnAngle)
                Else
                    'use original value
                    ftnTurnWithoutHittingTail = sngTurnAngle
                End If
            Else
                'use original value
                ftnTurnWithoutHittingTail = sngTurnAngle
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnTurnWithoutHittingTail")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Sends one command and returns the resulting pose; a move request that finds boolBotIsMoving
    ''' already True only sends its command as a course correction and returns the pose passed in.
    ''' </summary>
    Public Function ftnExecuteMove(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
                              ByVal strCommand As String, _
                              ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) As modPublicDeclarations.typeBotPose

        Try
            ' The input pose is what returns on shutdown, for a move type other than stop, Fwd, XY
            ' or Turn, and on the course-correction path.
            ftnExecuteMove = tbpEstimatedPose
            boolRangeReadingsAreFresh = False
            If boolSimulatedMovement Then
                ftnExecuteMove = ftnSimulatedExecuteMove(tbpEstimatedPose, strCommand, tbpTargetPose)
            ElseIf Not boolShutDown Then

                Dim boolMoving As Boolean
                Dim strArduinoResponse As String
                ' boolStop takes precedence over the move type, so a pending stop turns even a
                ' Fwd, XY or Turn request into a stop.
                If boolStop Or strTypeOfMove = "stop" Then
                    boolCourseCorrected = True
                    ftnExecuteMove = ftnLocalizeUsingDeadReckoning(tbpEstimatedPose, 0, tbpTargetPose)
                    ' A command already starting with "stop", as from ftnBotStop, is sent as
                    ' given; any other is replaced by "stop" with intPowerStopped.
                    strArduinoResponse = ftnSendCommand(If(strCommand.StartsWith("stop"), strCommand, "stop " & intPowerStopped))
                    boolBotIsMoving = False
                    frmDebug.WritePose(CStr(ftnElapsedTime()) & "       Pose Derived From Dead Reckoning", ftnExecuteMove)

                    ' The dead-reckoned pose becomes the reference that ftnCheckForMoveComError
                    ' measures distance and angle against.
                    tbpTargetPose = ftnExecuteMove
                    ftnExecuteMove = ftnLocalizeUsingOdometry(ftnExecuteMove, _
                                                              tbpStartingPose)
                    ftnExecuteMove = ftnCheckForMoveComError(ftnExecuteMove, strArduinoResponse, tbpTargetPose)

                    tbpTargetPoseGlobal = ftnExecuteMove
                    ' Writing the stop pose into both globals makes it the start and target for
                    ' whatever reads them next, including a move path still waiting on its own
                    ' command.
                    tbpStartingPose = ftnExecuteMove

                    ' Adds five inches, in grid cells, to each axis and 8 to the orientation
                    ' uncertainty; if sngFiveInches equals 2.5 grid sizes, each axis grows by 2.5.
                    ftnExecuteMove.LocationUncertainty.X = ftnExecuteMove.LocationUncertainty.X + sngFiveInches / sngGridSize
                    ftnExecuteMove.LocationUncertainty.Y = ftnExecuteMove.LocationUncertainty.Y + sngFiveInches / sngGridSize
                    ftnExecuteMove.OrientationUncertainty = ftnExecuteMove.OrientationUncertainty + 8
                    intMovementsSinceLocalization = 99 'set max to ensure localization after collision recovery
                    frmDebug.subWriteLogs(Drawing.Color.Red, CStr(ftnElapsedTime()) & " ************************ STOP commanded  ********************************")

                    ' Scan vectors are drawn from tbpBotPose and the spoken warning played only
                    ' when a collision was predicted, and the flag is cleared so the next stop
                    ' does not repeat them.
                    If boolCollisionPredicted Then
                        'Draw vectors at coordinates used to find obstacles
                        'This is only done when a collision is predicted
                        subDrawScanVectors(tbpBotPose, False)
                        frmDebug.subWriteLogs(Drawing.Color.Red, "                (Collision was predicted)")
                        ftnSendCommand("play phraseA 'Emergency Stop.  '")
                        boolCollisionPredicted = False
                    End If
                    boolCourseCorrected = False

                ElseIf (strTypeOfMove = "Fwd" Or _
                        strTypeOfMove = "XY" Or _
                        (strTypeOfMove = "Turn" And Not boolStop)) Then
                    ' The target is stored globally before sending because the dead reckoning
                    ' after the command returns reads tbpTargetPoseGlobal, and a stop during the
                    ' move can overwrite it.
                    tbpTargetPoseGlobal = tbpTargetPose
                    ' The bot interfaces read the move they are to make from the planned move.
                    tomTypeOfMovePlanned = If(strTypeOfMove = "Turn", TypeOfMove.TURN, If(strTypeOfMove = "Fwd", TypeOfMove.FWD, TypeOfMove.CURVE))
                    tbpStartingPosePlanned = tbpEstimatedPose
                    tbpTargetPosePlanned = tbpTargetPose

                    'Prevent execute Drive from happening twice
                    boolMoving = boolBotIsMoving
                    ' The course-correction path skips battery checks, logging and localization:
                    ' it restarts tbpStartingPose and timeMoveCommandSent from the given pose and
                    ' sends the new command.
                    If boolMoving Then ' this boolean is changed only within a couple of sub routines in this bas 
                        boolCourseCorrected = True
                        If boolDebugLWM Then
                            strDebug = strDebug & CStr(ftnElapsedTime()) & " $$$$$$$$$$$$$$$$$$$$$$$$ Course Correction command:  " & strCommand & vbCrLf
                        End If

                        'Do not localize while the bot is moving forward or turning
                        tbpStartingPose = tbpEstimatedPose
                        timeMoveCommandSent = Now
                        tbpBotPose = tbpStartingPose
                        strArduinoResponse = ftnSendCommand(strCommand)
                        'this code permits the BotStop function to correct robot course while in motion
                    Else
                        If boolDebugDrive Then
                            frmDebug.subWriteLogs(Drawing.Color.Red, "          <<<<<  ftnExecuteMove  START     ftnElapsedTime() = " & ftnElapsedTime())
                        End If

                        ' Can hold execution here in a loop until the battery reads normal again
                        ' or a stop or shutdown is requested.
                        ftnCheckBatteryForDisconnect()
                        boolCourseCorrected = False
                        frmDebug.subWriteMoveStartLogFile(strCommand, tbpTargetPose)

                        strStatusDriving = intDrivingSequenceNumber & " : Driving: " & strCommand
                        frmTorreRioTop.subUpdateStatusLine()
                        'UPDATEWHEEL ERROR
                        If Math.Abs(ftnAngleDifference(tbpTargetPose.Orientation, tbpEstimatedPose.Orientation)) >= 25 Then
                            ' A heading change of 25 degrees or more sets the counter to 99, above
                            ' the limit of 9 in ftnLocalizationNeeded, so localization follows
                            ' this move.
                            intMovementsSinceLocalization = 99
                        End If

                        tbpStartingPose = tbpEstimatedPose
                        timeMoveCommandSent = Now
                        tbpBotPose = tbpStartingPose
                        ' Start pose, send time and displayed pose are set just before sending
                        ' because the dead reckoning after the command works from tbpStartingPose.
                        strArduinoResponse = ftnSendCommand(strCommand)
                        ' Cleared once the command has returned.
                        boolBotIsMoving = False
                        ' A stop that came during the move (a key-up) left the move type "stop" and
                        ' its pose as tbpStartingPose: that pose, not this move's start, stands.
                        ftnExecuteMove = ftnLocalizeUsingDeadReckoning(tbpStartingPose, 0, tbpTargetPoseGlobal)
                        frmDebug.WritePose(CStr(ftnElapsedTime()) & "       Pose Derived From Dead Reckoning", ftnExecuteMove)
                        ' When a stop or course correction intervened, the odometry result is not
                        ' kept and the dead-reckoned pose stands.
                        If boolCourseCorrected Then
                            'should not occur - used when course correction is attempted
                            ftnLocalizeUsingOdometry(ftnExecuteMove, tbpStartingPose)
                            ' do not change the tbpStartingPose because the wheels haeve not yet had time
                            ' to make all the revolutions required to affect the move that was executing when
                            'the course correction started.
                        Else
                            ftnExecuteMove = ftnLocalizeUsingOdometry(ftnExecuteMove, tbpStartingPose)
                        End If
                        ' A reported communication error or timeout can replace the pose or raise
                        ' its uncertainty before it becomes the next start.
                        ftnExecuteMove = ftnCheckForMoveComError(ftnExecuteMove, strArduinoResponse, tbpTargetPose)
                        tbpTargetPose = ftnExecuteMove
                        tbpStartingPose = ftnExecuteMove
                        ' The status lines show this number, so it advances once per completed
                        ' normal move.
                        intDrivingSequenceNumber = intDrivingSequenceNumber + 1

                        If boolEnableLocalizationWhileMoving Then
                            subEndImageRecognition() '  Kills the thread if there is one
                        End If
                        boolRangeReadingsAreFresh = False
                        If boolDebugDrive Then
                            frmDebug.subWriteLogs(Drawing.Color.Red, "          <<<<<  ftnExecuteMove  END     ftnElapsedTime() = " & ftnElapsedTime())
                        End If
                    End If
                End If
            End If
            ' Lets pending UI events run when on the main thread, after every path including
            ' simulation and shutdown.
            subDoEventsIfMainThread()

        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnExecuteMove")
        End Try
    End Function

    ''' <summary>
    ''' The parameters strTypeOfMove and tbpStartingPose hide the module globals of the same names,
    ''' so this function works only with the values passed in.
    ''' </summary>
    Public Function ftnPostMovement(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
                                    ByVal strTypeOfMove As String, _
                                    ByVal tbpStartingPose As modPublicDeclarations.typeBotPose, _
                                    ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) As modPublicDeclarations.typeBotPose
        Try
            If boolDebugDrive Then
                frmDebug.subWriteLogs(Drawing.Color.Red, "          <<<<<  ftnPostMovement   START    ftnElapsedTime() = " & ftnElapsedTime())
            End If
            ftnPostMovement = tbpEstimatedPose
            ' In simulation the pose keeps the start's uncertainty and is not localized, unless a
            ' collision is being recovered.
            If boolSimulatedMovement Then
                If boolCollisionDetected Then
                    ftnPostMovement = ftnCollisionRecovery(ftnPostMovement)
                Else
                    ftnPostMovement.LocationUncertainty = tbpStartingPose.LocationUncertainty
                    ftnPostMovement.OrientationUncertainty = tbpStartingPose.OrientationUncertainty
                    ' Replans only when the path array value at the current cell is below 4096:
                    ' the SLAM path finder with boolSlam, otherwise a rebuilt path matrix with
                    ' costs to tmcDestination.
                    If intPathArray(ftnPostMovement.Location.X, ftnPostMovement.Location.Y) < 4096 Then
                        If boolSlam Then
                            ftnFindSlamPath()
                        Else
                            subGeneratePathMatrix()
                            ftnGeneratePathCosts(tmcDestination, ftnPostMovement.Location)
                        End If
                    End If
                End If
            ElseIf boolShutDown Then
                ' On shutdown the input pose is returned untouched.
                Exit Function
            Else
                ' Compass correction is applied only while orientation uncertainty is below 60.
                If tbpEstimatedPose.OrientationUncertainty < 60 Then
                    ftnPostMovement = frmCompass.ftnLocalizeUsingCompass(ftnPostMovement, tbpTargetPose)
                End If


                If boolCollisionDetected Then
                    ftnPostMovement = ftnCollisionRecovery(ftnPostMovement)
                    boolRangeReadingsAreFresh = False
                Else
                    boolRangeReadingsAreFresh = False
                    ' ftnLocalizationNeeded resets or advances intMovementsSinceLocalization on
                    ' every call, so each call here counts as one move.
                    If ftnLocalizationNeeded(tbpEstimatedPose, tbpStartingPose) Then
                        ftnPostMovement = ftnLocalize_Top(ftnPostMovement)
                        ' The last localized position moves only when localization lowered the
                        ' uncertainty factor; otherwise the six-inch rule keeps measuring from the
                        ' older point.
                        If ftnPoseUncertaintyFactor(ftnPostMovement) < ftnPoseUncertaintyFactor(tbpEstimatedPose) Then
                            tmcLastLocalizedPosition = ftnPostMovement.Location
                        End If
                    End If
                End If

                ' The commanded turn, from start to target heading, is passed as the move amount;
                ' ftnAmIStuck tests only Turn moves.
                If ftnAmIStuck(ftnPostMovement, strTypeOfMove, ftnAngleDifference(tbpStartingPose.Orientation, tbpTargetPose.Orientation), tbpStartingPose) Then
                    ftnPostMovement = ftnGetUnStuck(ftnPostMovement, strTypeOfMove)
                End If

                ' Lost recovery runs after every real move, whether or not localization or
                ' unsticking happened.
                ftnPostMovement = ftnLostRecoveryTop(ftnPostMovement, tbpTargetPose)


                If intPathArray(ftnPostMovement.Location.X, ftnPostMovement.Location.Y) < 4096 Then
                    subGeneratePathMatrix()
                    ftnGeneratePathCosts(tmcDestination, ftnPostMovement.Location)
                End If
                ' The final pose becomes the global target, so a later stop dead-reckons toward
                ' where the bot is now estimated to be.
                tbpTargetPoseGlobal = ftnPostMovement
            End If
            If boolDebugDrive Then
                frmDebug.subWriteLogs(Drawing.Color.Red, "          <<<<<  ftnPostMovement   END    ftnElapsedTime() = " & ftnElapsedTime())
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnPostMovement")
        End Try
    End Function 'ftnPostMovement

    ''' <summary>
    ''' Unlike ftnPostMovement, this reads the module's strTypeOfMove and tbpStartingPose, and on a
    ''' "com error" it widens the uncertainty stored in tbpStartingPose itself.
    ''' </summary>
    Public Function ftnCheckForMoveComError(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
                                            ByVal strResponse As String, _
                                            ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) As modPublicDeclarations.typeBotPose
        Try
            ftnCheckForMoveComError = tbpEstimatedPose
            ' InStr compares case-sensitively here, so only the lowercase "com error" text
            ' matches.
            If InStr(strResponse, "com error") <> 0 Then
                If strTypeOfMove = "Fwd" Or strTypeOfMove = "XY" Then
                    Dim sngDist As Single
                    sngDist = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
                    ' Half the estimated-to-target distance, in grid cells, is added to each axis:
                    ' a 40-unit move with sngGridSize 4 adds 5.
                    tbpStartingPose.LocationUncertainty.X = tbpStartingPose.LocationUncertainty.X + (sngDist / 2) / sngGridSize
                    tbpStartingPose.LocationUncertainty.Y = tbpStartingPose.LocationUncertainty.Y + (sngDist / 2) / sngGridSize
                End If
                ' XY counts as both a distance and a turn; the orientation term is half the
                ' absolute heading difference, e.g. 30 for a 60-degree change.
                If strTypeOfMove = "Turn" Or strTypeOfMove = "XY" Then
                    tbpStartingPose.OrientationUncertainty = tbpStartingPose.OrientationUncertainty + Math.Abs(ftnAngleDifference(tbpEstimatedPose.Orientation, tbpTargetPose.Orientation) / 2.0)
                End If
                ' The result falls back to the pose at the start of the move, carrying the
                ' uncertainty widened above.
                ftnCheckForMoveComError = tbpStartingPose
                ftnSendCommand("play phrase 'Communication error.  '")
                ' Uncertainty is raised to at least 12 on each axis and 17 in orientation, never
                ' lowered.
                ftnCheckForMoveComError.LocationUncertainty.X = Math.Max(ftnCheckForMoveComError.LocationUncertainty.X, 12)
                ftnCheckForMoveComError.LocationUncertainty.Y = Math.Max(ftnCheckForMoveComError.LocationUncertainty.Y, 12)
                ftnCheckForMoveComError.OrientationUncertainty = Math.Max(ftnCheckForMoveComError.OrientationUncertainty, 17)
                ' 4 is above the three-move threshold, so outside simulation and shutdown
                ' ftnLocalizationNeeded returns True on its next call when
                ' intConsecutiveTurnCounter is 2 or less.
                intMovementsSinceLocalization = 4
                frmDebug.subWriteLogs(Drawing.Color.Red, "  ")
                frmDebug.subWriteLogs(Drawing.Color.Red, CStr(Now) & " **************  Communication Error during movement.  ' *****************************")
                frmDebug.subWriteLogs(Drawing.Color.Red, "  ")
            ElseIf InStr(strResponse, "com timeout") <> 0 Then
                'try waiting longer
                ftnCheckForMoveComError.LocationUncertainty.X = Math.Max(ftnCheckForMoveComError.LocationUncertainty.X, 12)
                ' A timeout keeps the estimated pose but applies the same floors and counter as an
                ' error.
                ftnCheckForMoveComError.LocationUncertainty.Y = Math.Max(ftnCheckForMoveComError.LocationUncertainty.Y, 12)
                ftnCheckForMoveComError.OrientationUncertainty = Math.Max(ftnCheckForMoveComError.OrientationUncertainty, 17)
                intMovementsSinceLocalization = 4
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnCheckForMoveComError")
        End Try
    End Function

    ''' <summary>
    ''' Used instead of sending commands when boolSimulatedMovement is set, advancing the pose by
    ''' repeated dead reckoning and redrawing the bot until the move is nearly complete.
    ''' </summary>
    Public Function ftnSimulatedExecuteMove(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
                                         ByVal strCommand As String, _
                                         ByVal tbpTargetPose As modPublicDeclarations.typeBotPose) As modPublicDeclarations.typeBotPose

        ' With On Error Resume Next a failing step is skipped rather than ending the move, so the
        ' state resets at the end still run.
        On Error Resume Next

        ftnSimulatedExecuteMove = tbpEstimatedPose
        tbpTargetPoseGlobal = tbpTargetPose

        'just a modified copy of ftnExecuteMove   Must be kept in sync with ftnExecuteMove
        frmDebug.subDebugLog(Drawing.Color.Black, ">: " & strCommand)

        Dim sngSavedStartOfMoveDelay As Single
        Dim tmcTempLocation As typeMapCoordinate
        Dim sngTimer As Single
        sngSavedStartOfMoveDelay = sngStartOfMoveDelay
        ' The start-of-move delay is zero for the simulated move and restored afterwards.
        sngStartOfMoveDelay = 0

        subDoEventsIfMainThread()

        timeMoveCommandSent = Now()
        ' A simulated stop only pins the global target to the current pose and clears
        ' strTypeOfMove; nothing moves.
        If strTypeOfMove = "stop" Then
            tbpTargetPoseGlobal = tbpEstimatedPose
            strTypeOfMove = ""
        Else
            tbpStartingPose = tbpEstimatedPose
            ' Despite its name, sngTimer holds the straight-line distance of the move and bounds
            ' the Fwd and XY loops.
            sngTimer = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location) 'used to limit the amount of while looping time
            frmDebug.subWriteMoveStartLogFile(strCommand, tbpTargetPose)
            strStatusDriving = intDrivingSequenceNumber & " : Driving: " & strCommand


            'Simulate a delay in the execution of the move command
            Do While ((strTypeOfMove = "Turn" And Math.Abs(ftnConvertTo180(ftnAngleDifference(tbpEstimatedPose.Orientation, tbpTargetPose.Orientation))) - 0.5 >= Math.Abs(ftnAngleDifference(tbpStartingPose.Orientation, ftnSimulatedExecuteMove.Orientation))) Or _
                (strTypeOfMove = "Fwd" And Math.Abs(sngTimer) - sngGridSize >= ftnDistanceBetweenLocations(tbpStartingPose.Location, ftnSimulatedExecuteMove.Location)) Or _
                (strTypeOfMove = "XY" And Math.Abs(sngTimer) - sngGridSize >= ftnDistanceBetweenLocations(tbpStartingPose.Location, ftnSimulatedExecuteMove.Location))) And _
                Not boolStop And Not boolShutDown

                ' True only while the loop runs and cleared after it.
                boolBotIsMoving = True
                tmcTempLocation = ftnSimulatedExecuteMove.Location
                ' Each pass dead-reckons toward the target, and the loop ends only when these
                ' steps make enough progress or a stop or shutdown arrives.
                ftnSimulatedExecuteMove = ftnLocalizeUsingDeadReckoning(ftnSimulatedExecuteMove, 0, tbpTargetPose)
                subEraseOldBotLocation(tmcTempLocation)
                subDrawBot(ftnSimulatedExecuteMove)

                subDoEventsIfMainThread()

            Loop
        End If

        ' The pose the loop reached becomes the next start and global target, and collision
        ' prediction is cleared, as at the end of a real move.
        tbpStartingPose = ftnSimulatedExecuteMove
        intDrivingSequenceNumber = intDrivingSequenceNumber + 1

        tbpTargetPoseGlobal = ftnSimulatedExecuteMove
        boolBotIsMoving = False
        boolCollisionPredicted = False
        sngStartOfMoveDelay = sngSavedStartOfMoveDelay
        subDoEventsIfMainThread()

    End Function

    ''' <summary>
    ''' Checks run in order and the first that fires returns True; each call also resets
    ''' intMovementsSinceLocalization on True or adds one on False, so checking the same move twice
    ''' counts it twice.
    ''' </summary>
    Public Function ftnLocalizationNeeded(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, ByVal tbpStartingPose As modPublicDeclarations.typeBotPose) As Boolean
        'returns true if Localization is needed, otherwise false

        Try
            ftnLocalizationNeeded = False
            If boolSimulatedMovement Or boolShutDown Then
                'no need for localization
                ftnLocalizationNeeded = False
            ElseIf ftnPoseUncertaintyFactor(tbpStartingPose) > 480 Then 'exceeding What the highest side effect value from a blkDrivingTo block can handle
                ' This rule reads the start pose, not the current estimate.
                ftnLocalizationNeeded = True
            ElseIf boolSlam Then
                ' With boolSlam every call outside simulation and shutdown localizes.
                ftnLocalizationNeeded = True
            ElseIf Not boolPoseConfirmedAfterCollision Then
                ' An unconfirmed pose after a collision forces localization on every call until
                ' boolPoseConfirmedAfterCollision is True again.
                ftnLocalizationNeeded = True
            ElseIf ftnDistanceBetweenLocations(tmcLastLocalizedPosition, tbpEstimatedPose.Location) > sngSixInches Then
                ' Distance runs from tmcLastLocalizedPosition to the current estimate, not from
                ' the move's start.
                ftnLocalizationNeeded = True
            ElseIf intMovementsSinceLocalization > 9 Then
                ' Above 9 catches the 99 set by stops and large turns in ftnExecuteMove.
                ftnLocalizationNeeded = True
            ElseIf intConsecutiveTurnCounter <= 2 AndAlso intMovementsSinceLocalization > 2 Then
                'if the bot is going in nearly a straight line, then full localization is not routine untill there have been 3 conecutive movements
                ftnLocalizationNeeded = True
            End If
            ' With no other rule firing and at most two turns in a row, counts 0, 1 and 2 return
            ' False and advance, and the call at 3 returns True and resets, so straight driving
            ' localizes every fourth call; after more turns it waits until the count passes 9.
            If ftnLocalizationNeeded Then
                intMovementsSinceLocalization = 0
            Else
                intMovementsSinceLocalization += 1
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnLocalizationNeeded")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one low or unreadable reading was seen, after waiting for the
    ''' reading to recover; in simulation it returns False at once.
    ''' </summary>
    Public Function ftnCheckBatteryForDisconnect() As Boolean

        Try

            ftnCheckBatteryForDisconnect = False
            If boolSimulatedMovement Then Exit Function
            'check battery voltage and if too low then wait here for recharge
            Do
                ' The loop condition rereads strStatusBotVoltage and sngBotBatteryVoltage after
                ' this command.
                ftnSendCommand("battery")
                ' Low means the exact status text "   ??   ", a "--" in the status, or a voltage
                ' below 70% of sngDockTriggerBot; with sngDockTriggerBot 12.0 the limit is 8.4.
                If strStatusBotVoltage = "   ??   " Or InStr(strStatusBotVoltage, "--") <> 0 Or sngBotBatteryVoltage < (sngDockTriggerBot * 0.7) Then 'trigger is not temporary but system is unlikely to navigate docking routine
                    If boolMute = False Then Beep()
                    ftnCheckBatteryForDisconnect = True
                    ' The red status colour is not restored in this function.
                    frmTorreRioTop.StatusDriving.ForeColor = Drawing.Color.Red
                    strStatusDriving = intDrivingSequenceNumber & " : BATTERY DISCONNECTED! "
                    frmTorreRioTop.subUpdateStatusLine()
                    ' Each low round waits through subWait twice and sends a second battery
                    ' command before the loop condition is tested.
                    subWait(1000)

                    frmDebug.subWriteLogs(Drawing.Color.Black, CStr(Now()) & "    |||||||||||  BATTERY DISCONNECT DETECTED  |||||||||||")
                    frmDebug.subWriteLogs(Drawing.Color.Black, CStr(Now()) & "                   Battery Voltage = " & sngBotBatteryVoltage)
                    subDoEventsIfMainThread()
                    If boolMute = False Then Beep()
                    subWait(1500)
                    'check battery again.  At this point, the bot is probably docked and charging
                    ftnSendCommand("battery")
                End If

            Loop While (strStatusBotVoltage = "   ??   " Or InStr(strStatusBotVoltage, "--") <> 0 Or sngBotBatteryVoltage < (sngDockTriggerBot * 0.7)) And Not boolStop And Not boolShutDown
            ' The recovered voltage is logged only when a low reading was seen.
            If ftnCheckBatteryForDisconnect Then
                frmDebug.subWriteLogs(Drawing.Color.Black, CStr(Now()) & "                   Battery Reconnected.  Voltage = " & sngBotBatteryVoltage)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnCheckBatteryForDisconnect")
        End Try
    End Function

    ''' <summary>
    ''' Flags a Turn whose actual rotation falls short of the commanded one by more than both
    ''' orientation uncertainties: commanding 90 with uncertainties 5 and 10 flags stuck below 75
    ''' degrees turned.
    ''' </summary>
    Public Function ftnAmIStuck(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
                                ByVal strTypeOfMove As String, _
                                ByVal sngMoveDistance As Single, _
                                ByVal tbpStartingPose As modPublicDeclarations.typeBotPose) As Boolean

        ' Errors are skipped and the result stays False unless the test sets it.
        On Error Resume Next
        ftnAmIStuck = False

        'for now, focus on detecting stuck only for turn
        If strTypeOfMove = "Turn" Then
            If Math.Abs(ftnAngleDifference(tbpStartingPose.Orientation, tbpEstimatedPose.Orientation)) < Math.Abs(ftnConvertTo180(sngMoveDistance)) _
                    - tbpStartingPose.OrientationUncertainty _
                    - tbpEstimatedPose.OrientationUncertainty Then
                ftnAmIStuck = True
                ftnSendCommand("play phraseA 'I am stuck'")
                frmDebug.subWriteLogs(Drawing.Color.Black, CStr(Now()) & "    |||||||||||  I'm stuck  |||||||||||")
            End If
        End If

        'For now the only type of stuck that is likely to occur after a move command is prolonged failure to turn.
    End Function

    ''' <summary>
    ''' Works from the module's tbpBotPose, not the pose passed in, and returns tbpBotPose in every
    ''' case, including when a stop or shutdown skips the moves.
    ''' </summary>
    Public Function ftnGetUnStuck(ByVal tbpEstimatedPose As modPublicDeclarations.typeBotPose, _
                                ByVal strTypeOfMove As String) As modPublicDeclarations.typeBotPose

        On Error Resume Next

        ftnGetUnStuck = tbpEstimatedPose
        If Not boolStop And Not boolShutDown Then
            subDoEventsIfMainThread()
            ' After a stuck turn the bot drives six inches ahead, then toward a point two inches
            ' behind itself; after a stuck Fwd the order is reversed.
            If strTypeOfMove = "Turn" Then
                ' tbpTargetPoseGlobal serves as the target, keeping its orientation while only its
                ' location is replaced.
                tbpTargetPoseGlobal.Location = _
                    ftnLocationFromEstimatedPose(tbpBotPose, _
                                                0, _
                                                sngSixInches)
                ' Each ftnBotFwd call runs a full ftnExecuteMove, so the distance caps,
                ' zero-distance nudge and localization updates of a normal forward move apply.
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpTargetPoseGlobal)

                tbpTargetPoseGlobal.Location = _
                    ftnLocationFromEstimatedPose(tbpBotPose, _
                                                180, _
                                                sngTwoInches)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpTargetPoseGlobal)

            ElseIf strTypeOfMove = "Fwd" Then
                tbpTargetPoseGlobal.Location = _
                    ftnLocationFromEstimatedPose(tbpBotPose, _
                                                180, _
                                                sngSixInches)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpTargetPoseGlobal)

                tbpTargetPoseGlobal.Location = _
                    ftnLocationFromEstimatedPose(tbpBotPose, _
                                                0, _
                                                sngTwoInches)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpTargetPoseGlobal)
            End If
            subDoEventsIfMainThread()
        End If
        ftnGetUnStuck = tbpBotPose
    End Function


End Module
End Namespace
