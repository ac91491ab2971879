' Drives the bot to a map destination by repeatedly choosing a target pose, issuing one Turn, Fwd,
' XY or Stop move and updating the pose, until the bot is within a third of its diameter.
' subDriveToDestination_Top resets driving state, plans a path (a path matrix with costs, or a
' SLAM path) and runs the loop, while ftnControlDriving picks and sends each move. The shared
' tbpBotPose, tbpTargetPoseGlobal, tbpStartingPose and strTypeOfMove carry state between these
' calls and the course-correction thread. The Boolean entry functions report success with the same
' closeness test the loop uses.
Namespace TorreRio
Module modDriveToDestination

    '=======================================================================================
    Sub subDriveToDestination_Top(ByVal tmcDestination As typeMapCoordinate)
        Try
            frmDebug.subWriteLogs(Color.Black, Date.Now & " Drive to new destination: " & CInt(tmcDestination.X) & ", " & CInt(tmcDestination.Y))
            ' The planner's walk (ftnNextLocationRequiringTurn) ends at the shared destination.
            modPublicDeclarations.tmcDestination = tmcDestination

            ' Outside SLAM the driving sequence number restarts for each destination; in SLAM mode
            ' it keeps counting.
            If boolSlam = False Then
                intDrivingSequenceNumber = 0
            End If
            ' A move still in progress is dead-reckoned to the present and stopped, so the new
            ' drive starts from a current pose.
            If boolBotIsMoving = True Then
                tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, tbpBotPose)
                tbpBotPose = ftnBotStop(tbpBotPose)
            End If
            subInitializeDrivingControl(tbpBotPose)
            ' The last collision sequence number is set to -6 and collision detection is turned
            ' back on for the new drive.
            intLastCollisionSequenceNumber = -6
            boolCollisionDetectionEnable = True
            ' The STOP check comes after the bot has been stopped and driving control reset, so
            ' the early exit still leaves the bot halted; boolDrivingToDestination is not set on
            ' this path.
            If boolStop = True Then
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in  Please exit STOP mode first")
                Exit Sub
            End If
            subCheckForPause()
            timeDrivingStarted = Date.Now
            boolDrivingToDestination = True
            boolRangeReadingsAreFresh = False

            ' tbpStartingPose is the reference that the course-correction thread checks and
            ' corrects during each move.
            tbpStartingPose = tbpBotPose
            frmDock.subUnDock()

            subDrawDestination(tmcDestination)
            ' Non-SLAM planning computes path costs from the destination to the current location
            ' once; in SLAM mode the path is also recomputed on every loop pass.
            If boolSlam = False Then
                subGeneratePathMatrix()
                ftnGeneratePathCosts(tmcDestination, tbpBotPose.Location)
            Else
                ftnFindSlamPath()
            End If

            subDriveToDestinationLoop(tmcDestination)
            ' Runs whatever ended the loop and speaks only if the bot is close enough.
            subSpeakDestinationSuccess(tmcDestination)

            ' A stop command is always sent at this point; the finish message and status change
            ' happen only when not docking and when running on the UI thread.
            ftnSendCommand("stop")
            If frmTorreRioTop.mnuDock.Checked = False And Not frmTorreRioTop.InvokeRequired And boolDock = False Then
                frmDebug.subWriteFinishedMessage()
                frmTorreRioTop.StatusDriving.ForeColor = Color.Black
                strStatusDriving = intDrivingSequenceNumber & " : Finished Driving "
            End If
            frmTorreRioTop.subGuiUpdate()
            boolDrivingToDestination = False
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subDriveToDestination_Top: " & ex.Message)
            ' On failure the driving flag is cleared and a stop is sent, as on the normal path.
            boolDrivingToDestination = False
            ftnSendCommand("stop")
        End Try
    End Sub

    ''' <summary>
    ''' Drives from tbpEstimatedPose to tmcDestination; True when the bot ends there.
    ''' </summary>
    Function ftnDriveToDestinationTop(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcDestination As typeMapCoordinate) As Boolean
        ' Sets the shared pose first, since the whole drive reads tbpBotPose rather than a
        ' parameter.
        tbpBotPose = tbpEstimatedPose
        subDriveToDestination_Top(tmcDestination)
        ' Success uses the loop's exit threshold: with a diameter of 30, anything within just
        ' under 10.
        Return ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDestination) <= sngBotDiameter * 0.33333
    End Function

    ''' <summary>
    ''' Thread entry for the destination the user chose on the map, tmcDestination.
    ''' </summary>
    Function ftnDriveToUserChosenDestination() As Boolean
        ' Passes the current tbpBotPose, so the assignment in ftnDriveToDestinationTop leaves it
        ' unchanged.
        Return ftnDriveToDestinationTop(tbpBotPose, tmcDestination)
    End Function

    '==========================================================================================
    Sub subDriveToDestinationLoop(ByVal tmcDestination As typeMapCoordinate)
        Try
            Dim boolKeepGoing As Boolean = True
            Dim tbpTargetPose As typeBotPose
            Dim tbpActualStartingPose As typeBotPose
            '
            While ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDestination) > sngBotDiameter * 0.33333 And boolStop = False And boolKeepGoing = True And Not (boolSlam = True And (byteSlamRawMapArray(tmcDestination.X, tmcDestination.Y) <> 127 Or boolSlamCollision = True))
                If boolDebugDrive = True Then frmDebug.subWriteLogs(Color.Red, "          <<<<<  subDriveToDestinationLoop  START     ftnElapsedTime() = " & ftnElapsedTime())
                subCheckForPause()
                frmTorreRioTop.subGuiUpdate()
                If Not frmTorreRioTop.InvokeRequired Then frmTorreRioTop.StatusDriving.ForeColor = Color.Black
                ' The pose before the move is kept and handed to ftnPostMovement along with the
                ' move type and target.
                tbpActualStartingPose = tbpBotPose
                If boolDebugDrive Then frmDebug.WritePose(" subDriveToDestinationLoop: " & ftnElapsedTime() & " tbpBotPose = ", tbpBotPose)
                tbpTargetPose = ftnFindTargetPose(tbpBotPose)
                If boolDebugDrive Then frmDebug.WritePose(" subDriveToDestinationLoop: " & ftnElapsedTime() & "  Target Pose = ", tbpTargetPose)
                ' ftnControlDriving sets strTypeOfMove through its ByRef parameter, and
                ' ftnPostMovement then receives that move type.
                tbpBotPose = ftnControlDriving(tbpBotPose, tbpTargetPose, strTypeOfMove)
                tbpBotPose = ftnPostMovement(tbpBotPose, strTypeOfMove, tbpActualStartingPose, tbpTargetPoseGlobal)
                subDoEventsIfMainThread()
                ' An uncertainty factor below 288 marks the pose as confirmed; the flag is not
                ' cleared here when the factor is higher.
                If ftnPoseUncertaintyFactor(tbpBotPose) < 288 Then boolPoseConfirmedAfterCollision = True


                If boolSlam = True Then
                    ' In SLAM mode a poor localization triggers a scan before the path is
                    ' replanned from the updated pose.
                    If ftnGoodLocalization() = False Then
                        subScanForGoodLocalization()
                    End If
                    boolKeepGoing = ftnFindSlamPath()
                End If

                If boolDebugDrive = True Then frmDebug.subWriteLogs(Color.Red, "          <<<<<  subDriveToDestinationLoop  END     ftnElapsedTime() = " & ftnElapsedTime())
                ' Clearing the move type between passes gives the course-correction thread no Fwd,
                ' XY or Turn branch to run until the next move is chosen.
                strTypeOfMove = ""
            End While
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subDriveToDestinationLoop")
        End Try
    End Sub

    '========================================================================================
    Sub subSpeakDestinationSuccess(ByVal tmcDestination As typeMapCoordinate)
        If boolSlam = False And boolDock = False Then
            ' With a diameter of 30, a distance of 5 or less plays the first phrase, over 5 and up
            ' to 10 the second, and anything farther plays nothing; SLAM and dock modes skip this
            ' entirely.
            If ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDestination) <= (sngBotDiameter / 6) Then
                ftnSendCommand("play phraseA 'nailed it.'")
            ElseIf ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDestination) <= (sngBotDiameter / 3) Then
                ftnSendCommand("play phraseA 'close enough'")
            End If
        End If
    End Sub

    '============================================================================================
    Function ftnControlDriving(ByVal tbpEstimatedPose As typeBotPose, ByVal tbpTargetPose As typeBotPose, ByRef strTypeOfMove As String) As typeBotPose
        Try
            ' The function's return variable starts as the input pose, so that pose comes back if
            ' no branch assigns a new one or an exception is caught.
            ftnControlDriving = tbpEstimatedPose
            Dim sngTurnAngle As Single
            Dim sngDistanceToTargetLocation As Single
            '
            If boolDebugDrive = True And boolBotIsMoving = False Then frmDebug.subWriteLogs(Color.Red, "          <<<<<  ftnControlDriving  START     ftnElapsedTime() = " & ftnElapsedTime())
            ' The target is published to the shared global first; the branches below may overwrite
            ' its orientation or the whole pose.
            tbpTargetPoseGlobal = tbpTargetPose
            sngTurnAngle = ftnTurnAngle(tbpEstimatedPose, tbpTargetPose.Location)
            strTypeOfMove = ftnTypeOfMove(tbpEstimatedPose, tbpTargetPose)
            '
            If boolStop = True Then
                ftnControlDriving = ftnLocalizeUsingDeadReckoning(tbpEstimatedPose, 0, tbpTargetPose)
                strTypeOfMove = "Stop"
                ftnControlDriving = ftnBotStop(ftnControlDriving)

            ElseIf boolBotIsMoving = False And (strTypeOfMove = "Fwd" Or strTypeOfMove = "XY") And ftnObstacleDetected(tbpEstimatedPose, strTypeOfMove, tbpTargetPoseGlobal) Then
                ftnControlDriving = ftnObstacleAvoid(tbpEstimatedPose, tbpTargetPoseGlobal)

            Else
                If boolStop = False Then
                    Select Case strTypeOfMove
                        Case "Turn"
                            sngDistanceToTargetLocation = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
                            ' Turns in place unless the target is 135 degrees or more away in
                            ' heading and within ten inches; that case turns away and backs up
                            ' instead.
                            If Math.Abs(sngTurnAngle) < 135 Or sngDistanceToTargetLocation > sngTenInches Then
                                ' The turn target takes the current location, so only the
                                ' orientation changes.
                                tbpTargetPoseGlobal = tbpEstimatedPose
                                tbpTargetPoseGlobal.Orientation = ftnConvertTo360(ftnControlDriving.Orientation + sngTurnAngle)
                                ftnControlDriving = ftnBotTurn(ftnControlDriving, True, tbpTargetPoseGlobal)
                            Else
                                'Turn and backup
                                frmDebug.subWriteLogs(Color.Red, Date.Now & " ***** Turn and Backup: . ***************************")
                                ' Faces away from the target: a heading of 90 with a turn angle of
                                ' 160 gives 90 + 160 - 180 = 70. tbpTargetPoseGlobal keeps the
                                ' target location for the ftnBotFwd call that follows.
                                tbpTargetPoseGlobal.Orientation = ftnConvertTo360(ftnControlDriving.Orientation + sngTurnAngle - 180)
                                ftnControlDriving = ftnBotTurn(ftnControlDriving, False, tbpTargetPoseGlobal)
                                ' The pose is marked unconfirmed before the backing move.
                                boolPoseConfirmedAfterCollision = False
                                ftnControlDriving = ftnBotFwd(ftnControlDriving, tbpTargetPoseGlobal)
                            End If

                        Case "Fwd"
                            ftnControlDriving = ftnBotFwd(ftnControlDriving, tbpTargetPoseGlobal)

                        Case "XY"
                            ' XY moves set the target orientation to the turn angle added to the
                            ' current heading.
                            tbpTargetPoseGlobal.Orientation = ftnConvertTo360(ftnControlDriving.Orientation + sngTurnAngle)
                            ftnControlDriving = ftnBotXY(ftnControlDriving, tbpTargetPoseGlobal)

                        Case "Stop"
                            ' Stop dead-reckons to the present before stopping, as the STOP branch
                            ' above does.
                            ftnControlDriving = ftnLocalizeUsingDeadReckoning(ftnControlDriving, 0, tbpTargetPose)
                            ftnControlDriving = ftnBotStop(ftnControlDriving)

                    End Select
                End If
            End If

            If boolDebugDrive = True And boolBotIsMoving = False Then frmDebug.subWriteLogs(Color.Red, "          <<<<<  ftnControlDriving  END     ftnElapsedTime() = " & ftnElapsedTime())
            subDoEventsIfMainThread()
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnControlDriving")
        End Try
    End Function

End Module
End Namespace
