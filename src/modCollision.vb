Namespace TorreRio
Module modCollision

    ''' <summary>
    ''' Set True after a collision is corrected in SLAM mode. Nothing in this module sets it back to
    ''' False.
    ''' </summary>
    Public boolSlamCollision As Boolean = False


    '======================================================================
    '   Declarations from Dr Thrun's Pseudo code
    '======================================================================
    '''''''''algorithm collision_handler(...collision flag):
    ''check for collision flag
    ''if flag <> no_collision

    '     ''stop movement
    '     ''reverse robot
    '     ''localize via dead-reckoning (position tracking)
    ''   go to try_path

    '''''''''algorithm try_path(...new target pose):
    ''while target_pose_reached = false:
    ''  if flag <> no_collision then
    '    ''goto collision_handler
    '  else
    '    ''keep following path

    '=========================================================================================
    '   Functions added to implement Thrun's Pseudo-code
    '=========================================================================================
    ''' <summary>Check for Collision and return True if there is an active collision </summary>
    Public Function ftnCheckForCollision() As Boolean

        '============================================================================
        'Detect collisions from the front, back, right and left bumpers and IRs
        ' if collision detected, then stop and drive backward.
        '============================================================================

        Try

            ' When detection is disabled, False is returned and the collision code is left
            ' untouched.
            ftnCheckForCollision = False

            'Note on boolCollisionDetected, byteCollisionCode and boolCollisionDetectionEnable 
            '-----------------------------------------------------------------------------------
            '   If a collision is detected, boolCollisionDetected is set to True [in low-level routine]
            '   and byteCollisionCode is the value of the collision. boolCollisionDetectionEnable
            '   is used to ignore bumper switch detections when intentionally hitting something 
            '   [such as bumping into a wall to calibrate the compass].

            If boolCollisionDetectionEnable Then
                'If there is an active collision, leave "boolCollisionDetected = True" and return True
                'This value must be reset by the collision avoidance routine
                If boolCollisionDetected Or byteCollisionCode <> 7 Then
                    ' 7 means "no collision". While the flag is set or any other code is pending,
                    ' True is returned without polling the sensors again. Only
                    ' ftnCollisionRecovery clears both.
                    ftnCheckForCollision = True
                Else
                    ' In simulation, or with no bot connected, any pending code is cleared and no
                    ' hardware is queried. The IR check below can still raise a collision.
                    If boolSimulatedMovement Or Not boolBotConnected Then
                        ftnCheckForCollision = False
                        byteCollisionCode = 7   'Reset byteCollisionCode
                    ElseIf byteCollisionCode_API <> 7 Then
                        byteCollisionCode = byteCollisionCode_API
                        byteCollisionCode_API = 7
                    Else
                        'Get status of bumper switches [NOTE:  This can fail if someone moves ER1 manually].
                        'If so, continue and check everything but return False. If fail, still check for IRs
                        'For Evolution ER1, use the events - which works regardless of manual movement
                        If boolEnableBumperSwitches_ER1 Then
                            ' Val returns 0 for a reply that does not start with a number. 0 is
                            ' not 7, so such a reply is treated as a collision and falls into Case
                            ' Else.
                            byteCollisionCode = Val(ftnSendCommand("bumper"))
                            If byteCollisionCode = 7 Then strGetDigital = strGetDigital & ftnSendCommand("events")
                        End If
                    End If
                End If

                'Get collision code from events (use with ER1)
                ' Could also be used with Roomba
                If boolEnableEvolutionIR_ER1 Then
                    ' These IR checks run even when a bumper code was just read, and they
                    ' overwrite it. If several IRs appear in the response, "ir 1" wins, then "ir
                    ' 2".
                    If InStr(strMoveResponseForEvolutionIRs, "ir 1") <> 0 Then
                        byteCollisionCode = 5  'Left Front IR Collision
                    ElseIf InStr(strMoveResponseForEvolutionIRs, "ir 2") <> 0 Then
                        byteCollisionCode = 4  'Center Front IR Collision
                    ElseIf InStr(strMoveResponseForEvolutionIRs, "ir 3") <> 0 Then
                        byteCollisionCode = 6  'Right Front IR Collision
                    End If
                End If

                'If there is a new collision, find out the pose and drive backward
                If byteCollisionCode <> 7 AndAlso Not boolCollisionDetected Then

                    '------------ Stop and determine location (dead reckoning) when collision occurs -------------------
                    'Initially, estimated pose = starting pose.  When the error is greater than 0.2 ft then
                    'call this routine to use dead reckoning from the last confirmed pose.
                    'At start of driving, this is set to the current estimated position
                    'When a collision occurs, boolPoseConfirmedAfterCollision is set to False 
                    'which insures that correction occurs once and only once
                    tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpStartingPose, 0.2, tbpTargetPoseGlobal)
                    boolCollisionDetected = True    'This tells pButtonDrive to stop when conditions are met

                    'Stop the bot
                    tbpBotPose = ftnBotStop(tbpBotPose)

                    ftnCheckForCollision = True

                    frmDebug.WritePose(Now & ":   Collision - Pose Derived From Dead Reckoning:", tbpBotPose)

                    ' Cleared only when a new collision is found, so the pose is corrected once
                    ' per collision.
                    boolPoseConfirmedAfterCollision = False
                    ' Codes are 4 front, 5 left front, 6 right front and 3 rear; any other value
                    ' draws all four. Drawing angles follow the same rule: 0 front, 45 left, -45
                    ' right, 180 rear.
                    Select Case byteCollisionCode
                        Case 4
                            'Front bumper hit
                            If Not frmTorreRioTop.InvokeRequired Then
                                frmTorreRioTop.StatusDriving.ForeColor = Color.Red
                                subDrawBumperSwitch(tbpBotPose, 0)
                            End If
                            strStatusDriving = intDrivingSequenceNumber & ": COLLISION DETECTED -  Front"
                            frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Collision Detected -  Front")

                        Case 6
                            'Right from front bumper hit
                            If Not frmTorreRioTop.InvokeRequired Then
                                frmTorreRioTop.StatusDriving.ForeColor = Color.Red
                                subDrawBumperSwitch(tbpBotPose, -45)
                            End If
                            strStatusDriving = intDrivingSequenceNumber & ": COLLISION DETECTED - Right Front"
                            frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Collision Detected - Right Front")

                        Case 5
                            'Left from front bumper hit
                            If Not frmTorreRioTop.InvokeRequired Then
                                frmTorreRioTop.StatusDriving.ForeColor = Color.Red
                                subDrawBumperSwitch(tbpBotPose, 45)
                            End If
                            strStatusDriving = intDrivingSequenceNumber & ": COLLISION DETECTED - Left Front"
                            frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Collision Detected - Left Front")

                        Case 3
                            'Rear bumper hit
                            If Not frmTorreRioTop.InvokeRequired Then
                                frmTorreRioTop.StatusDriving.ForeColor = Color.Red
                                subDrawBumperSwitch(tbpBotPose, 180)
                            End If
                            strStatusDriving = intDrivingSequenceNumber & ": COLLISION DETECTED - Rear"
                            frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Collision Detected - Rear")

                        Case Else
                            If Not frmTorreRioTop.InvokeRequired Then
                                frmTorreRioTop.StatusDriving.ForeColor = Color.Red
                                subDrawBumperSwitch(tbpBotPose, 180)
                                subDrawBumperSwitch(tbpBotPose, 45)
                                subDrawBumperSwitch(tbpBotPose, -45)
                                subDrawBumperSwitch(tbpBotPose, 0)
                            End If
                            strStatusDriving = intDrivingSequenceNumber & ": COLLISION DETECTED "
                            frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Collision Detected ")

                    End Select
                End If

                ' Runs on every call while detection is enabled, even when no collision was found.
                frmTorreRioTop.subUpdateStatusLine()
            End If 'boolCollisionDetectionEnable 

            ' On an exception the result is whatever was assigned before the failure: False from
            ' the start, or True if a collision had already been flagged.
            Exit Function

        Catch ex As Exception

            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnCheckForCollision")

        End Try

    End Function

    ''' <summary>Correct Pose After Collision by backing up (if a switch activated) and then driving forward</summary>
    Public Function ftnCollisionRecovery(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose

        '=========================================================================================
        ' Collision Recovery
        '=========================================================================================
        'After stopping for a collision, this drives backwards and then goes forward in a different orientation
        Dim boolEnableBumperSwitchesTemp As Boolean = False
        Dim boolRecoveryActive As Boolean = False
        Try

            ' Default result is the incoming pose, returned as-is if boolStop is set and nothing
            ' below changes it.
            ftnCollisionRecovery = tbpEstimatedPose

            'Don't run this after a manual stop
            If Not boolStop Then

                subDoEventsIfMainThread()

                'Disable collision detection while moving the bot backwards
                boolCollisionDetectionEnable = False
                boolRecoveryActive = True

                frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Collision Recovery Initiated")

                'Wait to drive backwards until after the collision is cleared.  Normally a short delay
                'but it took much longer for the bot to run into a laser scanner and not back up
                subWait(250)

                'When backing up with a collision, bumper switches don't stop
                boolEnableBumperSwitchesTemp = boolEnableBumperSwitches_ER1
                ' Saved above and restored after recovery, so backing away from the obstacle is
                ' not halted by the same bumpers.
                boolEnableBumperSwitches_ER1 = False

                'Now enable for next check
                boolCollisionDetected = False

                ftnSendCommand("play phraseA dough!!")      '"I am very sorry" messes ups starting direction of the camera

                Dim sngBackupDistance As Single
                ' Call this once per recovery. It records the current sequence number, so a second
                ' call in the same move sees a gap of 0 and returns 3.
                Dim intFrequentCollisionMultiplier As Integer = ftnFrequentCollisionMultiplier()
                ' Counted after the multiplier is taken, once per recovery that is not skipped by
                ' a manual stop.
                intCollisions += 1

                'Backup the bot until it is past obstacles. Here, back up 10 inches then check again.
                Dim tbpCameraPose As typeBotPose = tbpEstimatedPose
                ' Back up at most ten inches, and one inch short of the nearest rear obstacle. An
                ' obstacle 6 inches behind gives a 5-inch backup.
                sngBackupDistance = Math.Min(sngTenInches, ftnRangerBackupObstacleDistance() - sngOneInch)

                'Set the # of degrees to turn and go forward
                Select Case byteCollisionCode

                    Case 6  '"ir 3" - right-front ir
                        ftnCollisionRecovery = ftnPoseAfterCollision(tbpEstimatedPose, -90)

                        'Write to screen
                        strStatusDriving = intDrivingSequenceNumber & ": COLLISION Recovery - Right Front"
                        frmTorreRioTop.subUpdateStatusLine()

                        'In order to set camera pan angle, define a pose for the camera with the 
                        '   location behind the bot with a distance of sngBackupDistance.
                        tbpCameraPose.Location = ftnLocationFromEstimatedPose(ftnCollisionRecovery, 180, sngBackupDistance)
                        ftnCollisionRecovery = ftnBotFwd(ftnCollisionRecovery, tbpCameraPose)
                        ftnSendCommand("play phrase 'it jumped in front of me!'")

                        ftnCollisionRecovery = ftnLocalize_Top(ftnCollisionRecovery)
                        ' The turn grows with how often collisions happen: 25, 50 or 75 degrees. A
                        ' right-front hit turns the positive way, the side drawn at +45 for a left
                        ' hit.
                        Dim sngAngle As Single = ftnConvertTo360(intFrequentCollisionMultiplier * 25)
                        'Redefine Camera pose with the new Orientation.
                        tbpCameraPose = ftnCollisionRecovery
                        tbpCameraPose.Orientation = ftnConvertTo360(ftnCollisionRecovery.Orientation + sngAngle)
                        ftnCollisionRecovery = ftnBotTurn(ftnCollisionRecovery, False, tbpCameraPose)

                        ftnCollisionRecovery = ftnLocalize_Top(ftnCollisionRecovery)
                        ' After the turn, move forward six inches along the new heading.
                        tbpCameraPose.Location = ftnLocationFromEstimatedPose(ftnCollisionRecovery, 0, sngSixInches)
                        ftnCollisionRecovery = ftnBotFwd(ftnCollisionRecovery, tbpCameraPose)

                    Case 5 '"ir 1" - left-front ir
                        ftnCollisionRecovery = ftnPoseAfterCollision(tbpEstimatedPose, 90)

                        'Write to screen
                        strStatusDriving = intDrivingSequenceNumber & ": COLLISION Recovery - Left Front"
                        frmTorreRioTop.subUpdateStatusLine()

                        'Move the bot backwards sngBackupDistance.
                        tbpCameraPose.Location = ftnLocationFromEstimatedPose(ftnCollisionRecovery, 180, sngBackupDistance)
                        ftnCollisionRecovery = ftnBotFwd(ftnCollisionRecovery, tbpCameraPose)
                        ftnSendCommand("play phrase 'pardon me!'")

                        ftnCollisionRecovery = ftnLocalize_Top(ftnCollisionRecovery)
                        ' Mirror of the right-front case: a negative turn of 25, 50 or 75 degrees,
                        ' away from the left side.
                        Dim sngAngle As Single = ftnConvertTo360(intFrequentCollisionMultiplier * -25)
                        'Redefine Camera pose with the new Orientation.
                        tbpCameraPose = ftnCollisionRecovery
                        tbpCameraPose.Orientation = ftnConvertTo360(ftnCollisionRecovery.Orientation + sngAngle)
                        ftnCollisionRecovery = ftnBotTurn(ftnCollisionRecovery, False, tbpCameraPose)

                        ftnCollisionRecovery = ftnLocalize_Top(ftnCollisionRecovery)
                        tbpCameraPose.Location = ftnLocationFromEstimatedPose(ftnCollisionRecovery, 0, sngSixInches)
                        ftnCollisionRecovery = ftnBotFwd(ftnCollisionRecovery, tbpCameraPose)

                    Case 4 '"ir 2" - center-front ir
                        ' Angle 0 adds uncertainty but leaves the orientation as it was (0 / 5 =
                        ' 0), so this case only backs up.
                        ftnCollisionRecovery = ftnPoseAfterCollision(tbpEstimatedPose, 0)
                        'Write to screen
                        strStatusDriving = intDrivingSequenceNumber & ": COLLISION Recovery -  Front"
                        frmTorreRioTop.subUpdateStatusLine()

                        'Don't change the angle at all.  Just back up.
                        tbpCameraPose.Location = ftnLocationFromEstimatedPose(ftnCollisionRecovery, 180, sngBackupDistance)
                        ftnCollisionRecovery = ftnBotFwd(ftnCollisionRecovery, tbpCameraPose)

                        ftnSendCommand("play phrase 'get out of my way!'")

                    Case 3  'rear
                        ftnCollisionRecovery = ftnPoseAfterCollision(tbpEstimatedPose, 180)

                        'This only occurs when a bumper is pressed.  This could be an issue
                        ' if the ER1 bumper switches are ever fixed.
                        'Write to screen
                        strStatusDriving = intDrivingSequenceNumber & ": COLLISION Recovery - Rear"
                        frmTorreRioTop.subUpdateStatusLine()

                        ' The move type is set before the obstacle vector is computed, because
                        ' that call takes it as an argument.
                        strTypeOfMove = "Fwd"
                        ' The target is placed ahead of tbpBotPose by ten inches at most, two
                        ' inches short of the obstacle ahead. An obstacle 8 inches ahead gives a
                        ' 6-inch target.
                        tbpTargetPoseGlobal.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, Math.Min(sngTenInches, ftnObstacleForwardDistance(ftnObstacleVectorTop(ftnCollisionRecovery, strTypeOfMove, tbpCameraPose)) - sngTwoInches))
                        ftnCollisionRecovery = ftnBotFwd(ftnCollisionRecovery, tbpCameraPose)
                        ftnSendCommand("play phrase 'it snuck up on me!'")

                    ' No movement here, but the flags and code are still reset below, so detection
                    ' resumes.
                    Case Else   'If the collision is resolved before reaching this far then
                        ' an entry here will mean that collision avoidance is exited
                        frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  No Action taken:  Bumper switch no longer registers a collision")

                End Select

                ' The color is reset only on the UI thread, matching where it was set to red.
                If Not frmTorreRioTop.InvokeRequired Then
                    frmTorreRioTop.StatusDriving.ForeColor = Color.Black
                End If

                'Check if bot is still on the map and a valid location
                ftnCollisionRecovery.Location = ftnCheckMapArrayLimits(ftnCollisionRecovery.Location)

                'Draw the bot at the corrected pose
                subDrawBot(ftnCollisionRecovery)

                'Test for In Wall and reset
                If ftnInWall(ftnCollisionRecovery.Location) Then ftnCollisionRecovery.Location = tbpEstimatedPose.Location

                'Set Collision Code to 7 to reset it
                boolCollisionDetected = False
                byteCollisionCode = 7   'To reset for next Check
                boolCollisionDetectionEnable = True

                'Restore test condition to original value
                boolEnableBumperSwitches_ER1 = boolEnableBumperSwitchesTemp
                boolRecoveryActive = False

            End If  'Was not stopped manually

            'Refine location using the compass
            subDoEventsIfMainThread()
            ' Runs even after a manual stop, so the pose is still refined when recovery was
            ' skipped.
            ftnCollisionRecovery = frmCompass.ftnLocalizeUsingCompass(ftnCollisionRecovery, ftnCollisionRecovery)

            'Refine location using pictures more finely and update laser scan
            ftnCollisionRecovery = ftnLocalize_Top(ftnCollisionRecovery)
            subDrawBot(ftnCollisionRecovery)
            ftnSendCommand("battery")

            Exit Function

        Catch ex As Exception

            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnCollisionRecovery: " & ex.Message)

            If boolRecoveryActive Then
                boolCollisionDetected = False
                byteCollisionCode = 7
                boolCollisionDetectionEnable = True
                boolEnableBumperSwitches_ER1 = boolEnableBumperSwitchesTemp
            End If

        End Try

    End Function

    ''' <summary>
    ''' Widens the pose uncertainty, relocalizes, then shifts location and orientation toward the
    ''' side that was hit. In SLAM mode it marks the hit point as occupied instead of moving the
    ''' location.
    ''' </summary>
    Private Function ftnPoseAfterCollision(ByVal tbpEstimatedPose As typeBotPose, ByVal sngCollisionAngle As Single) As typeBotPose

        '===========================================================
        'Correct pose after collision
        '===========================================================

        'Could also use compass given knowledge of wall orientations
        '    and IR reading
        Try

            'Pause before correcting the pose
            subWait(500)

            'VERBOSE LOG FILE
            'Write current pose to the log files
            If boolVerboseLogFile Then
                frmDebug.WritePose("Pose at start of Pose correction after collision", tbpEstimatedPose)
            End If

            'Both dead reckoing and the previous best pose (lower orientation and location uncertainty
            'unless it has not yet been updated from the start - assume two feet uncertainty.
            'This result is based on using one pose to correct the uncertainty of the other.

            tbpEstimatedPose.OrientationUncertainty += 30   '30 deg is the worst case error from collision

            ' Six inches divided by sngGridSize gives grid cells, so both axes widen by the same
            ' six inches.
            tbpEstimatedPose.LocationUncertainty.X += sngSixInches / sngGridSize
            tbpEstimatedPose.LocationUncertainty.Y += sngSixInches / sngGridSize

            'At this point tbpEstimatedPose contains the best estimate
            'based on using the pose with lower uncertainty to correct the pose with higher uncertainty
            ' HOWEVER, if the sequence of poses is [initial true; estimate; initial true; estimate], then
            'the final initial true will most likely be the most favorable.  However, printouts indicate 
            'the the most recent initial true is almost always judged to be more "faulty."
            'As a result, FIRST correcting location using compass (should not change orientation
            'VERY much), then set the orientation, then check everything
            tbpEstimatedPose = frmCompass.ftnLocalizeUsingCompass(tbpEstimatedPose, tbpEstimatedPose)

            'Separate functions primarily to correct uncertainty caused by collisions because there is
            'NO way to compare them accurately.
            ftnPoseAfterCollision = ftnLocalize_Top(tbpEstimatedPose)

            'Set initial value to False.  This routine sets it to True if it fails
            Dim boolInitialPoseSuspect As Boolean = False
            'This sets the most likely pose, to the closest validated wall, much closer
            ' Maintain orientation

            'SLAM needs to be based on dead reckoning location in pose validation
            ' applied to the final localized orientation
            'If dead reckoning then use the location a quarter bot diameter toward the collision
            ' Then need to set orientation = dead reckoning orientation
            ' then validate the pose and correct it as necessary

            If Not boolSlam Then ftnPoseAfterCollision.Location = _
                ftnLocationFromEstimatedPose(tbpEstimatedPose, sngCollisionAngle, sngBotDiameter / 4)

            'US readings are invalid for the first foot after a collision so IR readings are used to assure 
            ' wall distances are reset appropriately
            ftnPoseAfterCollision = ftnValidatePose(ftnPoseAfterCollision, tbpEstimatedPose, boolInitialPoseSuspect)

            'FOLLOWING MAKES LESS SENSE THAN THE ABOVE TO INITIALIZE ORIENTATION AFTER A COLLISION
            'BASED ON THE DEAD RECKONING ORIENTATION
            'If the collision angle was 180 then the forward direction should be continued.
            ' It is possible that it was just a head-on hit (not fully in front) but it is best to be
            'conservative and assume that the shortest local path was being followed which means as 
            'straight forward as possible
            'SO, only change the orientation if a front or side obstacle was encountered (collision 
            ' angle is not 180)
            'USE DEAD RECKONING VALUE OF ORIENTATION JUST TO ADD A UNCERTAINTY ORIENTATION = +/- 30 deg
            ' Needed if the angle is 0 degrees.
            If sngCollisionAngle <> 180 Then ftnPoseAfterCollision.Orientation = _
                ftnConvertTo360(tbpEstimatedPose.Orientation + (sngCollisionAngle / 5))

            'Now set the location
            'Don't set the location if bot is in the middle of a room. target location may not validate
            ' and the bot could wind up re-doing wall validaiton on every move
            'Early versions of the program used an average of the raw US distances, IR distances and
            'the distances derived from the uncertainty pose values.  RESULT was frequent jumping of 
            'the distances by up to .1 meters.

            '8/18/12 change:  If using SLAM, then use the dead reckoning to estimate location (orientation
            'is done with the compass.  Then erase it from the grid (cause it was clearly occupied)

            ' BAD LOCATION IS RETURNED WHEN LOCATION SET USING DEAD RECKONING IN SLAM (IF FIRST EVALUATIONS 
            ' ARE NOT INVALID (WHEN FIRST EVALUATION IS WORSE THAN SECOND THEN STICK WITH DEAD RECKONING.
            ' MODIFY SO THAT NO CORRECTION IS INITIALLY SUSPECTED.  IE FIRST EVALUATION IS ASSUMED TO BE
            'BETTER UNLESS A PROBLEM IS FOUND
            '==============================================================
            If boolSlam Then
                ' The point a quarter diameter toward the hit from the corrected pose is where the
                ' obstacle was struck, so it is marked more occupied.
                subSlamMarkAsMoreOccupied(ftnLocationFromEstimatedPose(ftnPoseAfterCollision, _
                    sngCollisionAngle, sngBotDiameter / 4))
                boolSlamCollision = True
            End If
            '==============================================================

            frmDebug.WritePose("Pose corrected due to collision ", ftnPoseAfterCollision)

        Catch ex As Exception

            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnPoseAfterCollision")

        End Try

    End Function

    ''' <summary>
    ''' Returns 1 to 3 to scale the recovery turn. Collisions a few moves apart give larger turns.
    ''' It also stores the current sequence number for the next call.
    ''' </summary>
    Public Function ftnFrequentCollisionMultiplier() As Integer

        ' A stored sequence number above the current one is pulled down to it, so the gap below is
        ' never negative. The gap goes through CShort, so a gap above 32767 raises
        ' OverflowException; nothing here catches it.
        If intLastCollisionSequenceNumber > intDrivingSequenceNumber Then intLastCollisionSequenceNumber = intDrivingSequenceNumber

        'If collisions occur not more than 2 sequence numbers apart (ie intervening non-collision moves)
        'the counter increases the length of the turn in steps of 25 degrees, and the multiplier
        ' never goes below 1
        Dim intFrequentCollisionMultiplier As Integer = _
            3 - CShort(intDrivingSequenceNumber - intLastCollisionSequenceNumber) \ 2

        ' Multiplier = 3 - gap \ 2, floored at 1. A gap of 0 or 1 gives 3, 2 or 3 gives 2, and 4
        ' or more gives 1 (a gap of 6 computes 0 and is raised to 1).
        If intFrequentCollisionMultiplier < 1 Then intFrequentCollisionMultiplier = 1

        'Used above to reset counter
        intLastCollisionSequenceNumber = intDrivingSequenceNumber

        Return intFrequentCollisionMultiplier

    End Function


End Module
End Namespace
