Namespace TorreRio
Module modObstacle

    Public Function ftnObstacleAvoid(ByRef tbpEstimatedPose As typeBotPose, tbpTargetPose As typeBotPose) As typeBotPose
        'This function assumes the bot is pointing at an obstacle and
        'avoids it by backing the robot up and turning it.
        Dim fltDistanceCommanded As Single
        Dim fltObstacleDistance As Single
        Dim ptcObstacle As typeMapCoordinate
        Dim trvObstacleVector As typeRangeVector
        Try
            ftnObstacleAvoid = ftnLocalize_Top(tbpEstimatedPose)       'Update position before looking for obstacles
            ' This uses the module-level strTypeOfMove, not a parameter. Other move types and
            ' simulated moves return the localized pose unchanged.
            If (strTypeOfMove = "Fwd" Or strTypeOfMove = "XY") And Not boolSimulatedMovement Then
                fltDistanceCommanded = ftnDistanceCommanded(ftnObstacleAvoid, tbpTargetPose)
                trvObstacleVector = ftnObstacleVectorTop(ftnObstacleAvoid, strTypeOfMove, tbpTargetPose)
                fltObstacleDistance = ftnObstacleForwardDistance(trvObstacleVector)
                ' An obstacle at exactly the commanded distance triggers avoidance.
                ' ftnObstacleDetected uses a strict comparison instead.
                If fltObstacleDistance <= fltDistanceCommanded Then
                    ftnSendCommand("play phraseA 'Oh Oh. Obstacle Detected'")
                    frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ": ")
                    frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ":######################### " & " Obstacle Detected " & " ##################################### ")
                    frmDebug.subWriteLogs(Color.Green, "               Obstacle Vector =" & trvObstacleVector.sngRange & " @ " & trvObstacleVector.sngAngle & " degrees")
                    ptcObstacle = ftnLocationFromEstimatedPose(ftnObstacleAvoid, trvObstacleVector)
                    subDrawSmallPurpleCircle(ptcObstacle)
                    ' A reflexive IR contact reports range 0; the turns below take it as six inches,
                    ' the distance the bot backs up, as a range of 0 would make their angle infinite.
                    If trvObstacleVector.sngRange = 0 Then trvObstacleVector.sngRange = sngSixInches
                    ' When more than 18 inches of clearance remain, the bot drives to 12 inches
                    ' short of the obstacle. Example: 30 inches clear gives an 18-inch move.
                    If fltObstacleDistance > ftnInchesToMapUnits(18) Then
                        ptcObstacle = ftnLocationFromEstimatedPose(ftnObstacleAvoid, trvObstacleVector)
                        fltDistanceCommanded = fltObstacleDistance - ftnInchesToMapUnits(12)
                        ' tbpTargetPose is passed ByVal, so changing it here does not alter the
                        ' caller's target.
                        tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, fltDistanceCommanded)
                        ftnObstacleAvoid = ftnBotFwd(ftnObstacleAvoid, tbpTargetPose)
                    ElseIf fltDistanceCommanded > 0 Then
                        ' Angle 180 from the current pose means six inches straight back, without
                        ' turning.
                        tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, sngSixInches)
                        ftnObstacleAvoid = ftnBotFwd(ftnObstacleAvoid, tbpTargetPose)
                        ftnObstacleAvoid = ftnLocalize_Top(ftnObstacleAvoid)       'Update position after backing up
                        ' A negative angle turns the bot left (orientation increases), otherwise
                        ' right. The turn shrinks with range: 10 * 12in / range gives 10 degrees
                        ' at 12 inches and 5 at 24.
                        If ftnConvertTo180(trvObstacleVector.sngAngle) < 0 Then
                            strStatusDriving = intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Left"
                            frmTorreRioTop.subUpdateStatusLine()
                            frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ": Avoiding Obstacle - Turning Left")
                            tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPose.Orientation + 10 * (ftnInchesToMapUnits(12) / trvObstacleVector.sngRange))
                            ftnObstacleAvoid = ftnBotTurn(ftnObstacleAvoid, False, tbpTargetPose)
                        Else
                            ' Right turns use 15 rather than 10 degrees per 12 inches of range.
                            tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPose.Orientation - 15 * (ftnInchesToMapUnits(12) / trvObstacleVector.sngRange))
                            ftnObstacleAvoid = ftnBotTurn(ftnObstacleAvoid, False, tbpTargetPose)
                            strStatusDriving = intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Right"
                            frmTorreRioTop.subUpdateStatusLine()
                            frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ": Avoiding Obstacle - Turning Right")
                        End If
                    Else
                        ' With no positive commanded distance, the bot turns in place without
                        ' backing up.
                        If ftnConvertTo180(trvObstacleVector.sngAngle) < 0 Then
                            strStatusDriving = intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Left"
                            frmTorreRioTop.subUpdateStatusLine()
                            frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ": Avoiding Obstacle - Turning Left")
                            tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPose.Orientation + 10 * (ftnInchesToMapUnits(12) / trvObstacleVector.sngRange))
                            ftnObstacleAvoid = ftnBotTurn(ftnObstacleAvoid, False, tbpTargetPose)
                        Else
                            tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPose.Orientation - 15 * (ftnInchesToMapUnits(12) / trvObstacleVector.sngRange))
                            ftnObstacleAvoid = ftnBotTurn(ftnObstacleAvoid, False, tbpTargetPose)
                            strStatusDriving = intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Right"
                            frmTorreRioTop.subUpdateStatusLine()
                            frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ": Avoiding Obstacle - Turning Right")
                        End If
                    End If
                    intMovementsSinceLocalization = 10  'Localize soon
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed, and the function returns whatever pose was last
            ' assigned.
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnObstacleAvoid")
        End Try
    End Function

    Public Function ftnObstacleDetected(ByVal tbpEstimatedPose As typeBotPose, ByVal strTypeOfMove As String, ByVal tbpTargetPose As typeBotPose) As Boolean
        'This function returns a TRUE when there is an obstacle in the bot's path
        'towards its target pose that is shorter than the distance between the bot and its
        'target pose.  It does not return TRUE for obstacles beyond the target pose or to the sides
        'of the bot's forward path.

        Dim fltDistanceToTargetPose As Single
        Dim fltObstacleDistance As Single
        Dim trvObstacleVector As typeRangeVector
        Try
            ftnObstacleDetected = False
            fltDistanceToTargetPose = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
            If (strTypeOfMove = "Fwd" Or strTypeOfMove = "XY") And Not boolSimulatedMovement Then
                trvObstacleVector = ftnObstacleVectorTop(tbpEstimatedPose, strTypeOfMove, tbpTargetPose)
                fltObstacleDistance = ftnObstacleForwardDistance(trvObstacleVector)
                ' An obstacle exactly at the target distance does not count as blocking.
                ftnObstacleDetected = fltObstacleDistance < fltDistanceToTargetPose
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnObstacleDetected")
        End Try
    End Function

    ''' <summary>
    ''' Sources are checked in a fixed order: reflexive IR, rangers, Kinect, then the map. Each
    ''' later source replaces the result only when its forward distance is shorter than the nearest
    ''' so far, which starts at the distance to the target. If nothing is closer than the target,
    ''' the vector stays at range 99999, angle 0.
    ''' </summary>
    Public Function ftnObstacleVectorTop(ByVal tbpEstimatedPose As typeBotPose, ByVal strTypeOfMove As String, ByVal tbpTargetPose As typeBotPose) As typeRangeVector
        'This function returns a range vector from the BOT to the next obstacle
        'which may be a wall, a ranger detected obstacle, or a kinect detected
        'obstacle.
        Dim fltNearestObstacleDistance As Single
        Dim strValues() As String
        Dim trvR_ObstacleVector As typeRangeVector
        Dim trvK_ObstacleVector As typeRangeVector
        Dim ptcObstacle As typeMapCoordinate
        Dim trvMapObstacleVector As typeRangeVector
        Dim ptcMapObstacle As typeMapCoordinate
        Try
            ftnObstacleVectorTop.sngAngle = 0
            ftnObstacleVectorTop.sngRange = 99999
            fltNearestObstacleDistance = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
            If boolER1Selected And boolEnableEvolutionIR_ER1 And Not boolBotIsMoving Then
                'Check Reflexive Sensors
                'Example: OK  0 0 0 11591 0 0 0 0 0 0 0 0
                strValues = ftnER1_Communicate("sense all", vbCrLf, 1500).Split(New Char() {ControlChars.Cr})
                strValues = strValues(0).Split(New Char() {" "c})
                ' Indexes up to 7 are read below, so a reply with fewer fields is ignored.
                If strValues(0) = "OK" And UBound(strValues) >= 9 Then 'Sensor should read OK
                    ' Index 1 is reported at 45 degrees, index 4 at 0 and index 7 at -45. A later
                    ' sensor wins only if its reading is at least as high as the earlier ones, so
                    ' the strongest reading over the threshold sets the angle, and ties go to the
                    ' later sensor.
                    If Val(strValues(1)) >= intEvolution_IR_Threshold Then ftnObstacleVectorTop.sngRange = 0 : ftnObstacleVectorTop.sngAngle = 45 : fltNearestObstacleDistance = 0
                    ' A contact sets the nearest distance to 0, so later sources can replace it
                    ' only with a negative forward distance. A range of 0 gives a forward distance
                    ' of -sngBotRadius.
                    If Val(strValues(4)) >= intEvolution_IR_Threshold And Val(strValues(4)) >= Val(strValues(1)) Then ftnObstacleVectorTop.sngRange = 0 : ftnObstacleVectorTop.sngAngle = 0 : fltNearestObstacleDistance = 0
                    If Val(strValues(7)) >= intEvolution_IR_Threshold And Val(strValues(7)) >= Val(strValues(4)) And Val(strValues(7)) >= Val(strValues(1)) Then ftnObstacleVectorTop.sngRange = 0 : ftnObstacleVectorTop.sngAngle = -45 : fltNearestObstacleDistance = 0
                End If
            End If
            If strTypeOfMove = "Fwd" And boolER1Selected And Not boolBotIsMoving Then
                trvR_ObstacleVector = ftnRangerObstacleVector(tbpEstimatedPose)
                If ftnObstacleForwardDistance(trvR_ObstacleVector) < fltNearestObstacleDistance Then
                    ftnObstacleVectorTop = trvR_ObstacleVector
                    fltNearestObstacleDistance = ftnObstacleForwardDistance(trvR_ObstacleVector)
                    If boolDebugObstacle Then frmDebug.subWriteLogs(Color.Black, "      OBSTACLE DETECTED BY RANGERS.  Range = " & ftnObstacleVectorTop.sngRange & " at " & ftnObstacleVectorTop.sngAngle & " degrees.")
                End If
            End If
            ' And binds tighter than Or, so the distance-from-start test applies only to "XY".
            ' "Fwd" moves always check the Kinect when it is connected.
            If (strTypeOfMove = "Fwd" Or strTypeOfMove = "XY" And ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpStartingPose.Location) > sngBotDiameter) And boolKinectConnected Then
                trvK_ObstacleVector = ftnKinectObstacleVector(tbpEstimatedPose)
                If ftnObstacleForwardDistance(trvK_ObstacleVector) < fltNearestObstacleDistance Then
                    ftnObstacleVectorTop = trvK_ObstacleVector
                    fltNearestObstacleDistance = ftnObstacleForwardDistance(trvK_ObstacleVector)
                    If boolDebugObstacle Then
                        frmDebug.WritePose("      OBSTACLE DETECTED BY KINECT.   From Pose = ", tbpEstimatedPose)
                        ptcObstacle = ftnLocationFromEstimatedPose(tbpEstimatedPose, ftnObstacleVectorTop.sngAngle, ftnObstacleVectorTop.sngRange)
                        frmDebug.subWriteLogs(Color.Black, "            OBSTACLE DETECTED BY KINECT.  Obstacle Vector  = " & ftnObstacleVectorTop.sngRange & " at " & ftnObstacleVectorTop.sngAngle & " degrees.")
                        frmDebug.subWriteLogs(Color.Black, "            OBSTACLE DETECTED BY KINECT.  Obstacle Location = " & ptcObstacle.X & ", " & ptcObstacle.Y)
                    End If
                End If
            End If
            ' Same precedence as above: "Fwd" always searches the map, while "XY" searches only
            ' after moving more than one bot diameter from the start.
            If strTypeOfMove = "Fwd" Or strTypeOfMove = "XY" And ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpStartingPose.Location) > sngBotDiameter Then
                trvMapObstacleVector = ftnMapObstacleVector(tbpEstimatedPose, tbpTargetPose)
                If ftnObstacleForwardDistance(trvMapObstacleVector) < fltNearestObstacleDistance Then
                    ftnObstacleVectorTop = trvMapObstacleVector
                    If boolDebugObstacle Then
                        frmDebug.WritePose("      OBSTACLE DETECTED ON MAP.   From Pose = ", tbpEstimatedPose)
                        ptcMapObstacle = ftnLocationFromEstimatedPose(tbpEstimatedPose, ftnObstacleVectorTop.sngAngle, ftnObstacleVectorTop.sngRange)
                        frmDebug.subWriteLogs(Color.Black, "            OBSTACLE DETECTED ON MAP.  Obstacle Vector  = " & ftnObstacleVectorTop.sngRange & " at " & ftnObstacleVectorTop.sngAngle & " degrees.")
                        frmDebug.subWriteLogs(Color.Black, "            OBSTACLE DETECTED ON MAP.  Obstacle Location = " & ptcMapObstacle.X & ", " & ptcMapObstacle.Y)
                    End If
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnObstacleVectorTop")
        End Try
    End Function

    Public Function ftnMapObstacleVector(ByVal tbpEstimatedPose As typeBotPose, tbpTargetPose As typeBotPose) As typeRangeVector
        'This function returns a range and angle to an OBSTACLE or INCLINE.
        'It compares the estimated pose to the return map to look for obstacles.
        'The angle is always forward (0) because the map does not store sensor orientation.

        Dim fltDistanceToTarget As Single
        Dim ptcObstacle As typeMapCoordinate
        Dim sngSearchDistance As Single
        Try
            ftnMapObstacleVector.sngRange = 9999
            ftnMapObstacleVector.sngAngle = 0
            ptcObstacle = tbpEstimatedPose.Location
            fltDistanceToTarget = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
            ' When the target is within one bot diameter, the map is not searched and the range
            ' stays 9999.
            If fltDistanceToTarget > sngBotDiameter Then
                sngSearchDistance = sngBotDiameter
                ' For "Fwd" the target is moved onto the current heading at the same distance, so
                ' the end test below follows the heading. The caller's copy is unaffected.
                If strTypeOfMove = "Fwd" Then tbpTargetPose.Location = ftnLocationFromLocation(ptcObstacle, tbpEstimatedPose.Orientation, fltDistanceToTarget)
                ftnMapObstacleVector.sngAngle = 0
                ' The first pass tests the bot's own cell. Later passes sample from one bot
                ' diameter outward in two-inch steps, stopping at the first hit, at the target,
                ' within two inches of it, or on boolStop.
                Do
                    If boolSlam Then
                        ' SLAM map cells above 128 count as occupied.
                        If byteSlamRawMapArray(ptcObstacle.X, ptcObstacle.Y) > 128 Then ftnMapObstacleVector.sngRange = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, ptcObstacle)
                    Else
                        If ftnInWall(ptcObstacle) Then ftnMapObstacleVector.sngRange = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, ptcObstacle)
                    End If
                    If strTypeOfMove = "Fwd" Then ptcObstacle = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngSearchDistance)
                    ' For "XY" the samples follow the path ftnXY_DR gives from tbpStartingPose,
                    ' not the current heading.
                    If strTypeOfMove = "XY" Then ptcObstacle = ftnXY_DR(tbpStartingPose, sngSearchDistance, tbpTargetPose, False).Location
                    sngSearchDistance += sngTwoInches
                Loop Until ftnMapLocationsEqual(ptcObstacle, tbpTargetPose.Location) Or ftnMapObstacleVector.sngRange <> 9999 Or ftnDistanceBetweenLocations(ptcObstacle, tbpTargetPose.Location) <= sngTwoInches Or boolStop
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnMapObstacleVector")
        End Try
    End Function
    Public Function ftnKinectObstacleVector(ByVal tbpEstimatedPose As typeBotPose) As typeRangeVector
        'This function returns a Range Vector from the Obstacle alerts stored in the trvScanVector array.
        'The trvScanVector array is built when objects are detected by KinectThread and KinectRGBThread.

        Dim sngHorizonalBeamOffset As Single
        Dim sngBeamAngle As Single
        Dim sngBeamOffset As Single
        Dim sngXToBeam As Single
        Dim ptcObstacle As typeMapCoordinate
        Dim tbpObstacleSensorPose As typeBotPose
        Dim sngBestOffset As Single
        Try
            ftnKinectObstacleVector.sngRange = 9999
            ftnKinectObstacleVector.sngAngle = 0
            If boolKinectConnected And Not ftnIAmLost(tbpEstimatedPose) Then
                ' The wait result is ignored. After one second the existing vectors are used,
                ' stale or not.
                evntVectorsAreFresh.WaitOne(1000)   'Wait for fresh vectors
                sngBeamOffset = 9999     ' initialize for use in the loop
                sngBestOffset = 9999
                'Treat the location of the scanner as a location which can be tested using the ECDF Test
                tbpObstacleSensorPose = tbpEstimatedPose
                tbpObstacleSensorPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, tmcScanVectorOffset)
                ' Only every fourth of the 128 beams is examined, 32 in all.
                For intBeamNumber As Short = 0 To 127 Step 4
                    ' A range of 0 means no return and is skipped.
                    If trvScanVectors(intBeamNumber).sngRange > 0 AndAlso ftnOrientationPointsRight(trvScanVectors(intBeamNumber).sngAngle) Then
                        If trvScanVectors(intBeamNumber).sngAngle > 0 Then
                            ' This is the lateral distance from the sensor to the bot's edge on
                            ' the beam's side.
                            sngHorizonalBeamOffset = sngBotRadius - tmcScanVectorOffset.Y
                        Else
                            sngHorizonalBeamOffset = sngBotRadius + tmcScanVectorOffset.Y
                        End If
                        sngBeamAngle = ftnDegreeToRadian(90 - Math.Abs(trvScanVectors(intBeamNumber).sngAngle))
                        ' Near 0 degrees the tangent grows without bound, so the beam is treated
                        ' as never leaving the bot's path.
                        If Math.Abs(trvScanVectors(intBeamNumber).sngAngle) < 0.1 Then
                            sngXToBeam = 9999
                        Else
                            ' This is the forward distance at which the beam crosses the bot's
                            ' side line. Example: offset 6, beam at 30 degrees gives 6 * tan 60 =
                            ' 10.4.
                            sngXToBeam = Math.Min(sngHorizonalBeamOffset * Math.Tan(sngBeamAngle), 9999)
                        End If
                        ' If the return lies beyond that crossing (here about 12), the hit is
                        ' outside the swept width and is ignored.
                        If sngXToBeam * sngXToBeam + sngHorizonalBeamOffset * sngHorizonalBeamOffset < trvScanVectors(intBeamNumber).sngRange * trvScanVectors(intBeamNumber).sngRange Then
                            sngBeamOffset = 9999
                        Else
                            ' This is the forward clearance from the bot's front. Example: range
                            ' 10 at 30 degrees gives 8.66 + offset.X - sngBotRadius.
                            sngBeamOffset = trvScanVectors(intBeamNumber).sngRange * Math.Sin(sngBeamAngle) + tmcScanVectorOffset.X - sngBotRadius
                        End If
                        If sngBeamOffset < sngBestOffset Then
                            ptcObstacle = ftnLocationFromEstimatedPose(tbpObstacleSensorPose, trvScanVectors(intBeamNumber))
                            ' The range is re-measured from the bot centre, not from the sensor,
                            ' so it matches the other sources.
                            ftnKinectObstacleVector.sngRange = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, ptcObstacle)
                            ftnKinectObstacleVector.sngAngle = trvScanVectors(intBeamNumber).sngAngle
                            sngBestOffset = sngBeamOffset
                        End If
                    End If 'Valid Vector
                Next intBeamNumber
            End If  'Camera Vectors are Enabled and timely
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnKinectObstacleVector")
        End Try
    End Function

    Public Function ftnRangerObstacleVector(ByVal tbpEstimatedPose As typeBotPose) As typeRangeVector
        'This function returns the range vector from the RANGERS to any walls or obstacles
        'when the rangers are enabled.  If the ranger vectors have all been shortened by a distance
        'equal to SngBotRadius, fltNearestObstaclebeamDistance will equal or be less
        'than 1 when the bot is in contact with an obstacle.

        Dim fltDistanceToArc As Single
        Dim fltDistanceToBeam As Single
        Dim fltNearestBeamDistance As Single
        Dim fltBestNearestBeamDistance As Single
        Dim fltBestDistance As Single
        Dim tbpRangerPose As typeBotPose
        Dim ptcObstacle As typeMapCoordinate
        Dim trvRangerObstacleVector As typeRangeVector
        Try
            ftnRangerObstacleVector.sngRange = 99999
            ftnRangerObstacleVector.sngAngle = 0
            If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.DarkGray, "" & Now & " ************************************ Check Rangers for obstacles ")
            'Find the shortest ranger distance to an obstacle on the left or right that is
            'less than it's maximum length.
            fltNearestBeamDistance = 99999
            fltBestNearestBeamDistance = 99999
            fltBestDistance = fltBestNearestBeamDistance
            tbpRangerPose = tbpEstimatedPose
            ftnRangerObstacleVector.sngRange = 99999
            ftnRangerObstacleVector.sngAngle = 0
            If boolER1Selected Then frmRangeFinder.subGetAllRangerReadingsER1()
            For intRangerNumber As Short = 1 To intHighestEnabledRangerNumber
                ' Only enabled rangers reading nonzero and under 70 cm are considered.
                If trfRangeFinders(intRangerNumber).boolEnable And trfRangeFinders(intRangerNumber).sngRange < ftnCmToMapUnits(70) And trfRangeFinders(intRangerNumber).sngRange <> 0 Then
                    trvRangerObstacleVector.sngRange = trfRangeFinders(intRangerNumber).sngRange
                    trvRangerObstacleVector.sngAngle = trfRangeFinders(intRangerNumber).intOrientation
                    fltNearestBeamDistance = trfRangeFinders(intRangerNumber).sngRange
                    If ftnOrientationPointsRight(trfRangeFinders(intRangerNumber).intOrientation) Then
                        If trfRangeFinders(intRangerNumber).intOrientation > 0 Then
                            fltDistanceToArc = sngBotRadius - trfRangeFinders(intRangerNumber).intOffset.Y
                        Else
                            fltDistanceToArc = sngBotRadius + trfRangeFinders(intRangerNumber).intOffset.Y
                        End If
                        'compute the row in which the arc and beam intersect or fltDistanceToBeam (dy in old terms)
                        If trfRangeFinders(intRangerNumber).intOrientation <> 0 Then
                            fltDistanceToBeam = fltDistanceToArc * Math.Tan(ftnDegreeToRadian(90 - Math.Abs(trfRangeFinders(intRangerNumber).intOrientation)))
                        Else
                            ' A straight-ahead beam never leaves the swept width.
                            fltDistanceToBeam = 999999
                        End If
                        ' This uses the same corridor test as the Kinect beams. A return beyond
                        ' the point where the beam crosses the bot's side line is ignored.
                        If fltDistanceToBeam * fltDistanceToBeam + fltDistanceToArc * fltDistanceToArc < fltNearestBeamDistance * fltNearestBeamDistance Then
                            fltBestNearestBeamDistance = 99999
                        Else
                            fltBestNearestBeamDistance = fltNearestBeamDistance * Math.Sin(ftnDegreeToRadian(90 - Math.Abs(trvRangerObstacleVector.sngAngle))) + trfRangeFinders(intRangerNumber).intOffset.X - sngBotRadius
                        End If
                        If fltBestNearestBeamDistance < fltBestDistance Then
                            tbpRangerPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, trfRangeFinders(intRangerNumber).intOffset)
                            ptcObstacle = ftnLocationFromEstimatedPose(tbpRangerPose, trvRangerObstacleVector)
                            ' The range is measured from the bot centre, but the angle is the
                            ' ranger's own orientation.
                            trvRangerObstacleVector.sngRange = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, ptcObstacle)
                            ftnRangerObstacleVector = trvRangerObstacleVector
                            fltBestDistance = fltBestNearestBeamDistance
                        End If
                    End If
                End If
            Next intRangerNumber
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnRangerObstacleVector")
        End Try
    End Function

    Public Function ftnObstacleForwardDistance(ByVal trvObstacleVector As typeRangeVector) As Single
        'This function returns the FORWARD distance to an obstacle that
        'can be directly experienced by the bot as it moves forward.  If the bot
        'can successfully move through the path with which the obstacle is associated
        'to reach its commanded pose, it will not have to avoid that obstacle.
        'This distance is: Vector Range Length * Cosine(Vector Angle) if the Sine of the
        'Vector Angle is less than the bot radius, infinity otherwise.
        On Error Resume Next
        ' Lateral offset = range * sin(angle). Only obstacles inside the bot's swept width count.
        ' Example: range 30, angle 10, radius 9 gives offset 5.2, which is inside, and a forward
        ' distance of 30 * 0.985 - 9 = 20.5.
        If trvObstacleVector.sngRange * Math.Sin(ftnDegreeToRadian(Math.Abs(trvObstacleVector.sngAngle))) < sngBotRadius Then
            ftnObstacleForwardDistance = trvObstacleVector.sngRange * Math.Cos(ftnDegreeToRadian(Math.Abs(trvObstacleVector.sngAngle))) - sngBotRadius
        Else
            ftnObstacleForwardDistance = 9999
        End If
    End Function

    Public Function ftnRangerBackupObstacleDistance() As Single
        'This function looks for obstacles on the back of the bot without changing orientation
        On Error Resume Next
        ftnRangerBackupObstacleDistance = 9999
        If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.DarkGray, Now & " **** Check for obstacles")
        If boolRangersAreEnabled Then
            For intRangerNumber As Short = 1 To intHighestEnabledRangerNumber
                If trfRangeFinders(intRangerNumber).boolEnable And trfRangeFinders(intRangerNumber).intOrientation = 180 Then
                    ' Only the first enabled rear-facing ranger is used. The result is 9999 when
                    ' there is none or rangers are disabled.
                    ftnRangerBackupObstacleDistance = frmRangeFinder.ftnRangeFinderRange(intRangerNumber) + sngBotRadius - trfRangeFinders(intRangerNumber).intOffset.X * sngGridSize
                    Exit Function
                End If
            Next intRangerNumber
        End If
    End Function
End Module
End Namespace
