Namespace TorreRio
Module modPreventCollisions


    Public Class classObstacleMoving

        ''' <summary>
        ''' Polling loop that runs until boolShutDown. While a forward or XY drive is under way it
        ''' checks about every 100 ms whether an obstacle lies closer than the target and raises
        ''' evntCollisionPredicted if so.
        ''' </summary>
        Public Sub subPreventCollisions()

            Dim intPreventCollisionMoveCounter As Short
            Dim sngFD As Single
            Dim sng40_INCHES As Single
            Dim sng6_INCHES As Single
            Dim tbpObstacleAdjustedTarget As typeBotPose
            Dim trvObstacleVector As typeRangeVector
            Dim sngCurrentDistanceToTarget As Single
            Dim boolLocalizationPerformed As Boolean


            Try

                'At any moment the bot could be bumped into abruptly and changed in angle

                sng40_INCHES = sngfortyInches * sngBotLinearVelocity / 50
                ' Both thresholds scale with sngBotLinearVelocity relative to 50. At the default
                ' 20, forty inches becomes 16 inches and six inches becomes 2.4 inches, in map
                ' units.
                sng6_INCHES = sngSixInches * sngBotLinearVelocity / 50

                intPreventCollisionMoveCounter = 0
                ' typeBotPose is a Structure, so this is a copy. Advancing it below never moves
                ' tbpBotPose itself.
                tbpObstacleAdjustedTarget = tbpBotPose
                sngFD = 0
                boolLocalizationPerformed = False

                Do Until boolShutDown

                    ' Start each drive's test pose from the bot's current pose.
                    tbpObstacleAdjustedTarget = tbpBotPose

                    'This loop runs while the bot is driving to a destination
                    Do While boolBotIsMoving And boolDrivingToDestination And boolSimulatedMovement = False And boolStop = False

                        intPreventCollisionMoveCounter = intPreventCollisionMoveCounter + 1

                        ' Turns are never checked; only straight and XY moves are.
                        If strTypeOfMove = "Fwd" Or strTypeOfMove = "XY" Then

                            'Localize the test, but do not affect the Odometry

                            tbpObstacleAdjustedTarget = ftnLocalizeUsingDeadReckoning(tbpObstacleAdjustedTarget, 0, tbpTargetPoseGlobal)

                            sngCurrentDistanceToTarget = ftnDistanceBetweenLocations(tbpTargetPoseGlobal.Location, tbpObstacleAdjustedTarget.Location)

                            ' Within the scaled six inches of the target, no obstacle check is
                            ' made, so arriving is never reported as a collision.
                            If sngCurrentDistanceToTarget > sng6_INCHES Then

                                trvObstacleVector = ftnObstacleVectorTop(tbpObstacleAdjustedTarget, strTypeOfMove, tbpTargetPoseGlobal)


                                sngFD = ftnObstacleForwardDistance(trvObstacleVector)

                                'Get the point of interception between the Targets and the Obstacles

                                'The forward distance is less than the distance to the target, and a collision will occur

                                If (sngFD < sngCurrentDistanceToTarget) And sngFD < sng40_INCHES And sngCurrentDistanceToTarget > sng6_INCHES _
                                    And boolBotIsMoving Then

                                    ' Handlers run synchronously on this thread before the logging
                                    ' and wait below.
                                    RaiseEvent evntCollisionPredicted()
                                    subDoEventsOnMainThread()
                                    ' After one prediction this thread blocks until the bot stops
                                    ' or a stop is given, so one approach raises the event once.
                                    Threading.Thread.Sleep(100)

                                    frmDebug.subWriteLogs(Color.Black, " /// Collision Predicted: Range = " + CStr(trvObstacleVector.sngRange) _
                                               + " at " + CStr(trvObstacleVector.sngAngle) + " degrees.")

                                    'Wait until the bot stops or the stop command is given
                                    Do While boolBotIsMoving And boolStop = False
                                        Threading.Thread.Sleep(100)
                                    Loop

                                    Threading.Thread.Sleep(100)
                                End If




                            End If      '  sngCurrentDistanceToTarget > sng6_INCHES

                        End If  'strTypeOfMove = "Fwd"...

                        Threading.Thread.Sleep(100)
                    Loop

                    ' The check count is reported only for forward moves, and only with obstacle
                    ' debugging on.
                    If intPreventCollisionMoveCounter > 0 And strTypeOfMove = "Fwd" Then
                        If boolDebugObstacle Then
                            frmDebug.subWriteLogs(Color.Black, "        (Checked for Obstacles " &
                                    CStr(intPreventCollisionMoveCounter) & " times)")
                        End If
                    End If

                    ' Reset so each count covers a single drive.
                    intPreventCollisionMoveCounter = 0

                    ' Slower idle poll while no drive is active.
                    Threading.Thread.Sleep(250)

                Loop

            Catch exceptError As Exception

                ' Any exception leaves the outer loop, so checking ends until this sub is called
                ' again.
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subPreventCollisions")

            End Try

        End Sub


        ''' <summary>
        ''' Raised on the collision-checking thread, not the UI thread.
        ''' </summary>
        Event evntCollisionPredicted()

    End Class

    ''' <summary>
    ''' Called on the scanner thread after every scan (classGetScanVectors.evntVectorsReceived), so
    ''' it reads the scan just taken and never waits. While a forward or curve move is under way, a
    ''' beam end inside the bot's width that lies nearer than the target, and within forty inches
    ''' scaled by velocity over 50, stops the bot. Bumpers are then checked by ftnCheckForCollision,
    ''' except on the ER1, whose move wait polls them itself over the same connection.
    ''' </summary>
    Public Sub subCollisionPredictAndDetect()
        Try
            Dim tmiMove As typeMoveInfo = ftnGetMoveInfo()
            If Not tmiMove.boolBotIsMoving Or boolSimulatedMovement Or boolStop Then Exit Sub
            If tmiMove.tomTypeOfMove = TypeOfMove.FWD Or tmiMove.tomTypeOfMove = TypeOfMove.CURVE Then
                Dim sngDistanceToTarget As Single = ftnDistanceBetweenLocations(tbpBotPose.Location, tmiMove.tbpTargetPose.Location)
                Dim sngNearest As Single = 9999
                For intBeam As Integer = 0 To 639 Step intBeamStep
                    Dim sngRange As Single = trvScanVectors(intBeam).sngRange
                    Dim sngAngle As Single = ftnDegreeToRadian(trvScanVectors(intBeam).sngAngle)
                    ' Forward and sideways from the bot centre; the sensor offset is X forward, Y
                    ' to the side of positive beam angles.
                    If sngRange > intScanVectorsMinRangeInches And sngRange < intScanVectorsMaxRangeInches And
                            Math.Abs(tmcScanVectorOffset.Y + sngRange * Math.Sin(sngAngle)) < sngBotRadius Then
                        sngNearest = Math.Min(sngNearest, tmcScanVectorOffset.X + sngRange * Math.Cos(sngAngle) - sngBotRadius)
                    End If
                Next
                If sngNearest < sngDistanceToTarget And sngNearest < sngfortyInches * sngBotLinearVelocity / 50 Then
                    boolCollisionPredicted = True
                    tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                    boolCollisionPredicted = False
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " /// Collision Predicted: obstacle " & FormatNumber(sngNearest, 1) & " ahead, target " & FormatNumber(sngDistanceToTarget, 1))
                End If
            End If
            If Not boolCollisionDetected And Not boolER1Selected Then boolCollisionDetected = ftnCheckForCollision()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subCollisionPredictAndDetect :  " & ex.ToString)
        End Try
    End Sub

End Module
End Namespace
