' Builds an occupancy map of unknown space while the robot explores it, and picks where to go
' next. subSlamTop drives in short forward steps. After each step, ftnLocalizeSlam updates the
' pose and, only when localization is good, writes every ranger and scan-vector reading into
' byteSlamRawMapArray through subUpdateSlamMap. That routine also keeps byteNavigationMap and
' bmpSlamMap in step with the raw map. When the way forward is blocked, ftnFindSlamPath searches
' for a cell that is still unexplored and reachable, plans a path to it, and either drives there
' or turns and tries again. All state lives in module-level globals shared with the rest of the
' program, above all tbpBotPose, tbpTargetPoseGlobal and boolStop.
Imports Emgu.CV
Imports Emgu.CV.Structure

Namespace TorreRio
Module modSLAM
    ''' <summary>
    ''' Raw occupancy per map cell, from 0 (free) up to 255 (occupied). Exactly 127 is what
    ''' ftnLocationUnexplored treats as unexplored, and 128 or more counts as blocked in
    ''' byteNavigationMap. VB upper bounds are inclusive, so each dimension holds one extra element
    ''' beyond the width and height. subLoadSlamMapArray reallocates the array.
    ''' </summary>
    Public byteSlamRawMapArray(intMapWidth, intMapHeight) As Byte


    ''' <summary>
    ''' Main exploration loop, run until boolStop is set. The beam count is forced to 320 while
    ''' mapping and restored to its previous value on exit.
    ''' </summary>
    Public Sub subSlamTop(ByVal sender As Object, ByVal e As System.EventArgs)
        ''This routine runs in the "topside" thread


        On Error Resume Next


        Dim boolDirectionIsChosen As Boolean
        Dim boolSlamMoveComplete As Boolean
        Dim intPreviousNumberOfBeams As Integer
        intPreviousNumberOfBeams = intNumberOfBeams
        intNumberOfBeams = 320

        ' Seeds the pose from odometry relative to the starting pose, so that the first
        ' ftnLocalizeSlam call has a starting estimate.
        ftnLocalizeUsingOdometry(tbpBotPose, tbpStartingPose)

        intLastCollisionSequenceNumber = -6
        intDrivingSequenceNumber = 0
        boolSlam = True

        frmDebug.subWriteLogs(Color.DarkGray, Now & " @@@@@@@@@@@ SLAM:  Start of Map Making   @@@@@@@@@@@")

        ' Each outer pass first drives forward in steps until blocked. It then either heads to a
        ' new unexplored destination or, failing that, turns to look for one.
        Do Until boolStop

            ftnSendCommand("battery")

            ' The inner loop ends only when the last step could not move forward and the obstacle
            ' ahead along the current heading is closer than 12 inches. Either condition is also
            ' met once boolStop is set.
            Do

                subConvertMapToArray()
                subDisplaySlamMap()

                ' The target is reset to the current pose so that the obstacle test in the loop
                ' condition measures along the heading the bot actually has.
                tbpTargetPoseGlobal = tbpBotPose

                frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ SLAM: Move forward until obstacle encountered: ")

                subCheckForPause()

                ' Localization is repaired by scanning before any move is attempted, so that map
                ' updates during the move use a trusted pose.
                If ftnGoodLocalization() = False Then
                    subScanForGoodLocalization()
                End If

                tbpBotPose = ftnLocalizeSlam()

                boolSlamMoveComplete = ftnSlamExecuteMove()
                intDrivingSequenceNumber += 1

                subPostSlamMove()

                subDoEventsIfMainThread()

            Loop Until (boolSlamMoveComplete = False Or boolStop = True) AndAlso (ftnObstacleForwardDistance(ftnObstacleVectorTop(tbpBotPose, strTypeOfMove, tbpTargetPoseGlobal)) < ftnInchesToMapUnits(12) Or boolStop = True)


            tbpBotPose = ftnLocalizeSlam()

            ' Path planning runs on a freshly localized pose; ftnFindSlamPath reads
            ' tbpBotPose.Location as the path start.
            boolDirectionIsChosen = ftnFindSlamPath()

            If boolDirectionIsChosen = True And boolStop = False Then

                subDriveToDestination_Top(tmcDestination)

                'Move to new destination
            ElseIf boolStop = False Then
                ' No unexplored locations available,  turn and reevaluate

                frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ SLAM: Searching for new unexplored locations: ")

                ' With no destination found, the bot turns 60 degrees from the current target
                ' heading. Collision recovery then runs before the next pass re-evaluates.
                tbpTargetPoseGlobal.Orientation = ftnConvertTo360(tbpTargetPoseGlobal.Orientation + 60)
                tbpBotPose = ftnBotTurn(tbpBotPose, True, tbpTargetPoseGlobal)

                tbpBotPose = ftnLocalizeSlam()
                subSlamCollisionRecovery()

            End If


        Loop

        'For Testing
        ftnSendCommand("play phrase 'All done'")

        frmDebug.subWriteLogs(Color.DarkGray, Now & "  @@@@@@@@@@@ SLAM:  Map Making Complete   @@@@@@@@@@@")

        boolSlam = False
        subDisplaySlamMap()
        subDrawBot(tbpBotPose)


        ' Restores the beam count saved at the start, so other modes are not left with the 320
        ' used for mapping.
        intNumberOfBeams = intPreviousNumberOfBeams
        strStatusDriving = "  Waiting For Command "
        frmTorreRioTop.subUpdateStatusLine()
    End Sub


    ''' <summary>
    ''' Localizes from tbpBotPose, stores the result back into the global and returns it. The return
    ''' value is assigned before the map update, so callers get the pose whether or not mapping
    ''' happens. Range data is written into the map only when ftnGoodLocalization accepts the pose,
    ''' which keeps readings taken from an uncertain position out of the map.
    ''' </summary>
    Public Function ftnLocalizeSlam() As typeBotPose

        tbpBotPose = ftnLocalize_Top(tbpBotPose)
        ftnLocalizeSlam = tbpBotPose


        If ftnGoodLocalization() Then

            subUpdateSlamMap_AllRangeMeasurements()
            ' Clears the cells under the bot after the range data, so that stray hits at the bot's
            ' own position are worn down.
            subUpdateSlamMap_BotFootprint(tbpBotPose.Location)

            subConvertMapToStraightLines()
        End If


    End Function

    ''' <summary>
    ''' True when the pose uncertainty factor is below 394. The same test gates map updates in
    ''' ftnLocalizeSlam and the scanning loop in subScanForGoodLocalization.
    ''' </summary>
    Public Function ftnGoodLocalization() As Boolean

        If ftnPoseUncertaintyFactor(tbpBotPose) < 394 Then Return True

        Return False


    End Function

    ''' <summary>
    ''' Returns True only when a destination other than the current cell was found and a path to it
    ''' was costed. On failure the chosen cell is marked more occupied, so later searches pass over
    ''' it.
    ''' </summary>
    Public Function ftnFindSlamPath() As Boolean

        ftnFindSlamPath = False



        ' Cleared before planning begins.
        boolSlamCollision = False

        ' The array rebuild and the buffer space must come before the search and the path matrix,
        ' which read the map state they produce.
        subConvertMapToArray()
        subAddBufferSpace()

        tmcDestination = ftnFindNearestUnexploredLocation()


        ' ftnFindNearestUnexploredLocation can return the bot's own location, in which case
        ' nothing is planned and the result stays False.
        If ftnMapLocationsEqual(tmcDestination, tbpBotPose.Location) = False Then

            subGeneratePathMatrix()

            ftnFindSlamPath = ftnGeneratePathCosts(tmcDestination, tbpBotPose.Location)

        End If


        If ftnFindSlamPath = True And boolStop = False Then

            subDrawDestination(tmcDestination)


            frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ ")
            frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ ")
            frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ ")
            frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ SLAM: New location to explore: " & tmcDestination.X & ", " & tmcDestination.Y)
            frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ ")
            frmDebug.subWriteLogs(Color.Black, Now & " @@@@@@@@@@@ ")


        ElseIf ftnFindSlamPath = False Then

            ' Worked example: an unexplored cell at 127 becomes 191, so ftnLocationUnexplored,
            ' which needs exactly 127, no longer accepts it.
            subSlamMarkAsMoreOccupied(tmcDestination)

        End If

    End Function


    ''' <summary>
    ''' Raises every cell in a square of plus or minus one inch around the location by 64. Cells
    ''' already at 192 or more are left alone, so a byte never passes 255 (191 + 64 = 255). Each
    ''' cell is clamped into the map first, so a square near an edge repeatedly raises the boundary
    ''' cells instead.
    ''' </summary>
    Public Sub subSlamMarkAsMoreOccupied(ByVal tmcLocation As typeMapCoordinate)

        Dim tmcWorkLocation As typeMapCoordinate

        For intX As Integer = tmcLocation.X - sngOneInch To tmcLocation.X + sngOneInch
            For intY As Integer = tmcLocation.Y - sngOneInch To tmcLocation.Y + sngOneInch

                tmcWorkLocation = ftnConvertToTMC(intX, intY)
                tmcWorkLocation = ftnCheckMapArrayLimits(tmcWorkLocation)


                If byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) < 192 Then byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) += 64

            Next
        Next

    End Sub


    Public Sub subLoadSlamMapArray()

        strStatusDriving = "Loading SLAM Map "
        frmTorreRioTop.subUpdateStatusLine()

        ' All per-cell arrays are reallocated to the current map size before filling.
        ' boolOccupiedCell also gets a particle dimension.
        ReDim byteSlamRawMapArray(intMapWidth, intMapHeight)
        ReDim byteNavigationMap(intMapWidth, intMapHeight)
        ReDim boolOccupiedCell(intParticles, intMapWidth, intMapHeight)

        ReDim boolCompassIsSuspect(intMapWidth, intMapHeight)
        ReDim byteDistanceFromWallArray(intMapWidth, intMapHeight)

        For intXcoordinate As Short = 0 To intMapWidth - 1
            For intYcoordinate As Short = 0 To intMapHeight - 1

                ' The green channel is inverted: a white pixel (G = 255) gives raw 0, meaning
                ' free, and a black pixel gives 255, meaning occupied.
                byteSlamRawMapArray(intXcoordinate, intYcoordinate) = 255 - bmpMap.GetPixel(intXcoordinate, intYcoordinate).G

                ' The same 128 threshold that subUpdateSlamMap uses turns the raw value into a
                ' navigation value of 0 or 255.
                If byteSlamRawMapArray(intXcoordinate, intYcoordinate) < 128 Then
                    byteNavigationMap(intXcoordinate, intYcoordinate) = 0
                Else
                    byteNavigationMap(intXcoordinate, intYcoordinate) = 255
                End If

            Next
        Next

        subDisplaySlamMap()


    End Sub

    ''' <summary>
    ''' Returns True when the bot drove forward. It probes for an obstacle along a point 24 inches
    ''' ahead and then picks the step length. A 12 inch step needs boolKinectConnected and more than
    ''' 24 inches of clearance. A 6 inch step needs more than 12 inches of clearance. Anything less
    ''' turns the bot instead of moving it. Example: with 18 inches clear the bot moves 6 inches;
    ''' with 30 inches clear and no Kinect it also moves 6 inches.
    ''' </summary>
    Public Function ftnSlamExecuteMove() As Boolean

        'Slam moves forward 12 or 6 inches at a time
        'To keep new map data coming in at frequent intervals


        On Error Resume Next


        ftnSlamExecuteMove = False

        strStatusDriving = intDrivingSequenceNumber & ": Moving  "
        frmTorreRioTop.subUpdateStatusLine()


        strTypeOfMove = "Fwd"
        tbpTargetPoseGlobal.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, ftnInchesToMapUnits(24))
        Dim tvTargetVector As typeRangeVector = ftnObstacleVectorTop(tbpBotPose, strTypeOfMove, tbpTargetPoseGlobal)
        tvTargetVector.sngRange = ftnObstacleForwardDistance(tvTargetVector)

        ' Keeps the current orientation in the target, so only the Location set by each branch
        ' differs from the present pose.
        tbpTargetPoseGlobal = tbpBotPose

        If boolKinectConnected = True And tvTargetVector.sngRange > ftnInchesToMapUnits(24) Then

            tbpTargetPoseGlobal.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, ftnInchesToMapUnits(12))
            tbpBotPose = ftnBotFwd(tbpBotPose, tbpTargetPoseGlobal)
            ftnSlamExecuteMove = True

        ElseIf tvTargetVector.sngRange > ftnInchesToMapUnits(12) Then

            tbpTargetPoseGlobal.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, sngSixInches)
            tbpBotPose = ftnBotFwd(tbpBotPose, tbpTargetPoseGlobal)
            ftnSlamExecuteMove = True

        End If


        ' After any move the target again matches the pose, so the turn below is measured from
        ' where the bot actually is.
        tbpTargetPoseGlobal = tbpBotPose

        If ftnSlamExecuteMove = False Then
            ' Turn one way or the other to get around the obstacle
            tbpBotPose = ftnLocalizeSlam()
            ' The turn direction follows the obstacle vector's angle. Negative turns left by
            ' adding 20 degrees; zero or positive turns right by subtracting 35, a larger turn.
            If tvTargetVector.sngAngle < 0 Then
                frmDebug.subWriteLogs(Color.DarkGray, Now & intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Left")
                strStatusDriving = intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Left"
                frmTorreRioTop.subUpdateStatusLine()
                tbpTargetPoseGlobal.Orientation = ftnConvertTo360(tbpTargetPoseGlobal.Orientation + 20)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTargetPoseGlobal)
            Else
                frmDebug.subWriteLogs(Color.DarkGray, Now & intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Right")
                strStatusDriving = intDrivingSequenceNumber & ":  Avoiding Obstacle - Turning Right"
                tbpTargetPoseGlobal.Orientation = ftnConvertTo360(tbpTargetPoseGlobal.Orientation - 35)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTargetPoseGlobal)
                frmTorreRioTop.subUpdateStatusLine()
            End If

        End If

        subDoEventsIfMainThread()

    End Function


    ''' <summary>
    ''' Runs after each forward step. It optionally waits for fresh range data, then handles
    ''' collisions and redraws the bot.
    ''' </summary>
    Public Sub subPostSlamMove()

        ' Displays are started from inside this routine

        If frmSlam.radioWaitForScan.Checked Then
            ' Waits one second per count of updnTime, showing the seconds left. Example: a value
            ' of 3 shows 3, 2, 1.
            For intSlamScanDelay As Integer = 1 To frmSlam.updnTime.Value
                strStatusDriving = intDrivingSequenceNumber & ":  Waiting For Range Data " & (frmSlam.updnTime.Value - intSlamScanDelay + 1).ToString
                frmTorreRioTop.subUpdateStatusLine()
                subWait(1000)
            Next
        End If


        subDoEventsIfMainThread()

        subSlamCollisionRecovery()
        subDrawBot(tbpBotPose)

        subDoEventsIfMainThread()

    End Sub

    ''' <summary>
    ''' Keeps calling ftnCollisionRecovery and relocalizing while boolCollisionDetected is set and
    ''' boolStop is not. The check is only re-run while the flag is False, so the loop ends only
    ''' when something else clears the flag or stop is requested.
    ''' </summary>
    Public Sub subSlamCollisionRecovery()

        If boolCollisionDetected = False Then boolCollisionDetected = ftnCheckForCollision()

        Do While boolCollisionDetected = True And boolStop = False
            frmDebug.subWriteLogs(Color.Green, intDrivingSequenceNumber & ":  Collision Recovery  ##################################### ")
            subDoEventsIfMainThread()
            tbpBotPose = ftnCollisionRecovery(tbpBotPose)


            subDisplaySlamMap()

            subDoEventsIfMainThread()

            If boolCollisionDetected = False Then boolCollisionDetected = ftnCheckForCollision()

            tbpBotPose = ftnLocalizeSlam()
        Loop

    End Sub

    ''' <summary>
    ''' If any one of the three uncertainties exceeds its cap, all three are reset to the caps
    ''' together: 20 inches in grid units for X and Y, and 20 for orientation.
    ''' </summary>
    Sub subLimitSlamUncertainties()


        'Cap unertainties at 20 inches for X and Y,
        ' This prevents drift from odometry renderer bot very unreliable

        If tbpBotPose.LocationUncertainty.X > ftnInchesToMapUnits(20) / sngGridSize _
            Or tbpBotPose.LocationUncertainty.Y > ftnInchesToMapUnits(20) / sngGridSize _
            Or tbpBotPose.OrientationUncertainty > 20 _
        Then
            tbpBotPose.LocationUncertainty.X = ftnInchesToMapUnits(20) / sngGridSize
            tbpBotPose.LocationUncertainty.Y = ftnInchesToMapUnits(20) / sngGridSize
            tbpBotPose.OrientationUncertainty = 20
        End If

    End Sub

    ''' <summary>
    ''' Turns in place, relocalizing after each turn, until the pose becomes good or one full circle
    ''' has been turned. This happens only when there are landmarks and the visual recognizer is
    ''' enabled. Uncertainties are capped afterwards either way.
    ''' </summary>
    Public Sub subScanForGoodLocalization()

        Dim intScanCount As Integer
        Dim intNumberOfTurns As Integer


        ' Repeatedly turn while scanning for a good quality GPI,
        '  to reestablish a good pose estimate
        ' Give up if one complete 360 scan is complete
        If ftnLMCount() > 0 And ftnVisualRecognizerEnabled() = True Then

            intScanCount = 0
            ' Each turn is 80% of the camera field of view, so views overlap. Example: a 60 degree
            ' FOV gives 48 degree turns, and 360 / 48 = 7.5 rounds to 8 turns.
            intNumberOfTurns = 360 / (sngCameraFOV * 0.8)

            strStatusDriving = intDrivingSequenceNumber & ": Position unsure.  Scanning. "
            frmTorreRioTop.subUpdateStatusLine()

            Do While intScanCount < intNumberOfTurns And boolStop = False And boolShutDown = False And ftnGoodLocalization() = False

                tbpTargetPoseGlobal = tbpBotPose
                tbpTargetPoseGlobal.Orientation = ftnConvertTo360(tbpTargetPoseGlobal.Orientation + -sngCameraFOV * 0.8)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTargetPoseGlobal)
                tbpBotPose = ftnLocalizeSlam()

                subSlamCollisionRecovery()

                intScanCount += 1
            Loop

        End If

        subLimitSlamUncertainties()


    End Sub

    ''' <summary>
    ''' Counts landmark slots 1 to 126 that have a name; slot 0 is not examined.
    ''' </summary>
    Public Function ftnLMCount() As Integer

        Dim intLMCountProc As Integer

        For intLMIndex = 1 To 126
            If tlmLandMarkArray(intLMIndex).LandMarkName <> "" Then
                intLMCountProc += 1
            End If
        Next

        Return intLMCountProc

    End Function


    ''' <summary>
    ''' Feeds every usable reading into the map. Rangers count only if enabled, and both sources
    ''' count only if their range exceeds the bot radius, which drops readings that fall inside the
    ''' bot itself. The slam map is redrawn once at the end, not once per reading.
    ''' </summary>
    Public Sub subUpdateSlamMap_AllRangeMeasurements()

        subPushSlamRecords()

        For intRangerNumber = 1 To intHighestEnabledRangerNumber

            If trfRangeFinders(intRangerNumber).boolEnable = True And trfRangeFinders(intRangerNumber).sngRange > sngBotRadius Then


                subUpdateSlamMap_Ranger(intRangerNumber)

            End If

        Next

        For intScanVectorNumber = 0 To 127

            If trvScanVectors(intScanVectorNumber).sngRange > sngBotRadius Then

                subUpdateSlamMap_ScanVector(intScanVectorNumber)

            End If

        Next

        subDoEventsIfMainThread()
        subDisplaySlamMap()

    End Sub


    ''' <summary>
    ''' Traces one ranger beam from the sensor's offset position, marking cells as free at unit
    ''' steps up to one grid cell short of the reading. The endpoint is marked occupied only when
    ''' the reading is below the sensor's maximum, since a maximum reading means nothing was hit.
    ''' Example: range 40, maximum 99, grid size 1 gives cells at 0 to 39 marked free and the cell
    ''' at 40 marked occupied.
    ''' </summary>
    Public Sub subUpdateSlamMap_Ranger(ByVal intRangerNumber As Integer)


        ' Mark everything in the field of view in front of the sensor as EMPTY. 
        ' Then mark the target if the sensor range was something less than 99 (the Max Range)

        On Error Resume Next

        Dim sngIncrementSize As Single
        Dim tbpRangerPose As typeBotPose     'global pose of the bot relative to the sensor source
        Dim tmcMapLocation As typeMapCoordinate
        Dim tvRangeVector As typeRangeVector

        strStatusDriving = ":  Mapping Ranger Data "
        frmTorreRioTop.subUpdateStatusLine()

        If boolStop Then
            Exit Sub
        End If

        tvRangeVector.sngAngle = trfRangeFinders(intRangerNumber).intOrientation
        tvRangeVector.sngRange = trfRangeFinders(intRangerNumber).sngRange

        tbpRangerPose = tbpBotPose
        tbpRangerPose.Location = ftnLocationFromEstimatedPose(tbpRangerPose, trfRangeFinders(intRangerNumber).intOffset)

        ' The free-space trace stops at the smaller of the reading and the sensor maximum.
        sngIncrementSize = Math.Min(trfRangeFinders(intRangerNumber).sngRange, trfRangeFinders(intRangerNumber).sngMaxRange) - sngGridSize

        For intCount As Integer = 0 To sngIncrementSize

            tvRangeVector.sngRange = intCount
            tmcMapLocation = ftnLocationFromEstimatedPose(tbpRangerPose, tvRangeVector)

            subUpdateSlamMap(tmcMapLocation, 0)

        Next


        If trfRangeFinders(intRangerNumber).sngRange < trfRangeFinders(intRangerNumber).sngMaxRange Then
            tvRangeVector.sngRange = trfRangeFinders(intRangerNumber).sngRange
            tmcMapLocation = ftnLocationFromEstimatedPose(tbpRangerPose, tvRangeVector)

            subUpdateSlamMap(tmcMapLocation, 100)

        End If

    End Sub

    ''' <summary>
    ''' Works like subUpdateSlamMap_Ranger, but uses tmcScanVectorOffset for the sensor position and
    ''' caps the free trace at 177 inches. The endpoint at the full measured range is always marked
    ''' occupied, with no maximum-range test.
    ''' </summary>
    Public Sub subUpdateSlamMap_ScanVector(ByVal intScanVectorNumber As Integer)

        ' Mark everything in the field of view in front of the sensor as EMPTY. 
        ' Then mark the target if the sensor range was something less than 99 (the Max Range)

        On Error Resume Next

        Dim sngIncrementSize As Single
        Dim tbpRangerPose As typeBotPose     'global pose of the bot relative to the sensor source
        Dim tmcMapLocation As typeMapCoordinate
        Dim tvRangeVector As typeRangeVector

        strStatusDriving = ":  Mapping ScanVector Data "
        frmTorreRioTop.subUpdateStatusLine()

        If boolStop Then
            Exit Sub
        End If

        tvRangeVector.sngAngle = trvScanVectors(intScanVectorNumber).sngAngle
        tvRangeVector.sngRange = trvScanVectors(intScanVectorNumber).sngRange

        tbpRangerPose = tbpBotPose
        tbpRangerPose.Location = ftnLocationFromEstimatedPose(tbpRangerPose, tmcScanVectorOffset)

        sngIncrementSize = Math.Min(trvScanVectors(intScanVectorNumber).sngRange, ftnInchesToMapUnits(177)) - sngGridSize

        For intCount As Integer = 0 To sngIncrementSize

            tvRangeVector.sngRange = intCount
            tmcMapLocation = ftnLocationFromEstimatedPose(tbpRangerPose, tvRangeVector)

            subUpdateSlamMap(tmcMapLocation, 0)

        Next


        tvRangeVector.sngRange = trvScanVectors(intScanVectorNumber).sngRange
        tmcMapLocation = ftnLocationFromEstimatedPose(tbpRangerPose, tvRangeVector)
        subUpdateSlamMap(tmcMapLocation, 100)

    End Sub

    ''' <summary>
    ''' Moves one clamped cell toward the measurement. 100 means occupied and 0 means free. With the
    ''' weight at 1, an occupied reading adds 32 (capped at 255) and a free reading subtracts 8
    ''' (floored at 0). Example: an unexplored 127 becomes 159 after a hit, or 119 after a free
    ''' pass, crossing the 128 navigation threshold. The navigation map and the bitmap pixel are
    ''' updated to match.
    ''' </summary>
    Public Sub subUpdateSlamMap(ByVal tmcMapLocation As typeMapCoordinate, ByVal intMeasuredOccupiedPercentage As Integer)

        Dim newColor As Byte

        tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)


        Dim byteExistingValue As Byte = byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y)

        ' Readings within 48 inches get full reliability. A zero distance gives an infinite
        ' floating ratio, which the cap brings back to 1.
        Dim sngReliabilityFactor As Single = ftnInchesToMapUnits(48) / ftnDistanceBetweenLocations(tbpBotPose.Location, tmcMapLocation)
        If sngReliabilityFactor > 1 Then sngReliabilityFactor = 1

        Dim sngWeightFactor As Single = (sngReliabilityFactor * ftnInchesToMapUnits(30)) / (ftnMapUnitsToInches(tbpBotPose.LocationUncertainty.X + tbpBotPose.LocationUncertainty.Y) * sngGridSize + tbpBotPose.OrientationUncertainty) * Math.Abs(50 - intMeasuredOccupiedPercentage) / 50

        sngWeightFactor = Math.Sqrt(sngWeightFactor)
        If sngWeightFactor > 1 Then sngWeightFactor = 1

        sngWeightFactor = 1


        ' 100 * 2.55 = 255 exceeds any value below 255, so occupied readings always raise the
        ' cell. A 0 reading never passes this test and takes the free branch.
        If intMeasuredOccupiedPercentage * 2.55 * sngWeightFactor > byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) Then
            If byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) < 255 - 32 Then
                byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) += 32 * sngWeightFactor
            Else
                byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) = 255
            End If

        Else
            If intMeasuredOccupiedPercentage * 2.55 + 255 * (1 - sngWeightFactor) < byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) Then
                If byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) > 4 * 2 - 1 Then
                    byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) -= 4 * 2 * sngWeightFactor
                Else
                    byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) = 0
                End If
            End If
        End If


        If byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y) < 128 Then
            byteNavigationMap(tmcMapLocation.X, tmcMapLocation.Y) = 0
        Else
            byteNavigationMap(tmcMapLocation.X, tmcMapLocation.Y) = 255
        End If

        ' color slam map based on map array

        bmpSlamMap.SetPixel(tmcMapLocation.X, tmcMapLocation.Y, ftnGreyToColor(255 - byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y)))

        newColor = byteSlamRawMapArray(tmcMapLocation.X, tmcMapLocation.Y)

    End Sub


    ''' <summary>
    ''' Clears a square of (2r + 1) cells per side, where r is a third of the bot diameter. Each
    ''' call lowers each cell by one free step, not to zero.
    ''' </summary>
    Public Sub subUpdateSlamMap_BotFootprint(ByVal tmcMapLocation As typeMapCoordinate)


        ' Marks a square around the bot's current location as EMPTY,
        ' since the bot itself is standing there

        Dim intBotRadius As Integer
        intBotRadius = sngBotDiameter / 3

        Dim tmcMarkCorrelationLocation As typeMapCoordinate

        For tmcMarkCorrelationLocation.X = tmcMapLocation.X - intBotRadius To tmcMapLocation.X + intBotRadius
            For tmcMarkCorrelationLocation.Y = tmcMapLocation.Y - intBotRadius To tmcMapLocation.Y + intBotRadius

                subUpdateSlamMap(tmcMarkCorrelationLocation, 0)

            Next
        Next

    End Sub


    ''' <summary>
    ''' Redraws the whole bitmap from byteNavigationMap: free cells white and blocked cells black.
    ''' The rebuilt array is prepared first.
    ''' </summary>
    Public Sub subDisplayThresholdedSlamMap()
        ' build a navigation array from the slam map array

        On Error Resume Next


        subConvertMapToArray()

        For intXcoordinate = 0 To intMapWidth - 1
            subDoEventsIfMainThread()
            For intYcoordinate = 0 To intMapHeight - 1

                If byteNavigationMap(intXcoordinate, intYcoordinate) = 0 Then
                    bmpSlamMap.SetPixel(intXcoordinate, intYcoordinate, ftnGreyToColor(255))
                Else
                    bmpSlamMap.SetPixel(intXcoordinate, intYcoordinate, ftnGreyToColor(0))
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Works only on the UI thread (InvokeRequired False); calls from other threads do nothing. The
    ''' OpenCV image is built from bmpSlamMap before the mode is chosen, so every mode starts from
    ''' the current raw drawing.
    ''' </summary>
    Public Sub subDisplaySlamMap()


        Dim cvimSlamMap As Image(Of Bgr, Byte)
        cvimSlamMap = New Image(Of Bgr, Byte)(bmpSlamMap)

        If frmTorreRioTop.InvokeRequired = False Then

            ' The SLAM picture is displayed as it is; the smooth and edge modes display a
            ' processed copy in its place and leave bmpSlamMap itself unchanged.
            bmpMap = bmpSlamMap

            If frmSlam.mnuMapRaw.Checked Then

                strStatusDriving = "SLAM Raw Map"

            ElseIf frmSlam.mnuMapThreshold.Checked Then  ' map made by thresholding the SLAM raw image

                subDisplayThresholdedSlamMap()

                strStatusDriving = "SLAM Thresholded Map"

            ElseIf frmSlam.mnuMapSmooth.Checked Then

                Dim cvimSmoothMap As Image(Of Gray, Byte)
                ' Grayscale, then pyramid down and up, which blurs while keeping size, then a
                ' Gaussian smooth and a binary threshold at 129, giving a cleaned black and white
                ' map.
                cvimSmoothMap = cvimSlamMap.Convert(Of Gray, Byte)().PyrDown.PyrUp.SmoothGaussian(3).ThresholdBinary(New Gray(129), New Gray(255))
                bmpMap = cvimSmoothMap.ToBitmap()

                strStatusDriving = "SLAM Smooth Map"

            ElseIf frmSlam.mnuMapEdge.Checked Then

                Dim cvimCannySlamMap As Image(Of Gray, Byte)
                cvimCannySlamMap = cvimSlamMap.Convert(Of Gray, Byte)().PyrDown.PyrUp.Canny(New Gray(64), New Gray(120))
                ' Canny edges with thresholds 64 and 120, inverted so edges come out dark on a
                ' white background.
                bmpMap = cvimCannySlamMap.Not.ToBitmap()

                strStatusDriving = "SLAM Edge Map "

            End If

            frmTorreRioTop.subUpdateStatusLine()


            frmTorreRioTop.subGuiUpdate()

        End If


    End Sub

    ''' <summary>
    ''' Searches in two phases. First come five rays from -60 to 60 degrees in 30 degree steps, from
    ''' the bot radius out to 25 inches. Each ray stops at the first raw cell above 143. If no ray
    ''' hits, it then sweeps diagonal offsets. The result is whichever location the search ends on,
    ''' and ftnFindSlamPath compares it against the bot's own location.
    ''' </summary>
    Public Function ftnFindNearestUnexploredLocation() As typeMapCoordinate

        Dim boolFoundUnexplored As Boolean
        Dim tmcLocationClosest As typeMapCoordinate
        tmcLocationClosest = tbpBotPose.Location

        boolFoundUnexplored = False


        Dim tmcLocationTestReach As typeMapCoordinate

        For intOrientation As Short = -60 To 60 Step 30
            subDoEventsIfMainThread()
            For intRange As Integer = sngBotRadius To sngTwentyFiveInches
                tmcLocationTestReach = ftnLocationFromEstimatedPose(tbpBotPose, intOrientation, intRange)
                If byteSlamRawMapArray(tmcLocationTestReach.X, tmcLocationTestReach.Y) > 127 + 16 Then Exit For


                ' Only look if you have not yet found one
                If boolFoundUnexplored = False Then
                    If ftnLocationUnexploredAndReachable(tmcLocationTestReach) = True Then
                        boolFoundUnexplored = True
                    End If
                    ' While nothing has been found, each tested point along the rays becomes the
                    ' fallback result. Once a point qualifies, the flag freezes it as the answer.
                    tmcLocationClosest = tmcLocationTestReach
                End If
            Next
        Next


        subDoEventsIfMainThread()

        ' Look in the four closest quadrants, up, down, right and left.
        'Find the nearest location that qualifies
        For intXoffset As Short = sngBotRadius To intMapWidth
            For intYoffset As Short = sngBotRadius To intMapHeight


                If boolFoundUnexplored = False Then

                    ' Only look if you have not yet found one

                    If boolFoundUnexplored = False Then
                        tmcLocationTestReach = ftnConvertToTMC(tbpBotPose.Location.X + intXoffset, tbpBotPose.Location.Y + intYoffset)
                        boolFoundUnexplored = ftnLocationUnexploredAndReachable(tmcLocationTestReach)
                    End If

                    If boolFoundUnexplored = False Then
                        tmcLocationTestReach = ftnConvertToTMC(tbpBotPose.Location.X - intXoffset, tbpBotPose.Location.Y + intYoffset)
                        boolFoundUnexplored = ftnLocationUnexploredAndReachable(tmcLocationTestReach)
                    End If

                    If boolFoundUnexplored = False Then
                        tmcLocationTestReach = ftnConvertToTMC(tbpBotPose.Location.X + intXoffset, tbpBotPose.Location.Y - intYoffset)
                        boolFoundUnexplored = ftnLocationUnexploredAndReachable(tmcLocationTestReach)
                    End If

                    If boolFoundUnexplored = False Then
                        tmcLocationTestReach = ftnConvertToTMC(tbpBotPose.Location.X - intXoffset, tbpBotPose.Location.Y - intYoffset)
                        boolFoundUnexplored = ftnLocationUnexploredAndReachable(tmcLocationTestReach)
                    End If

                    If boolFoundUnexplored = True Then
                        tmcLocationClosest = tmcLocationTestReach
                    End If

                End If

            Next
        Next

        Return tmcLocationClosest


    End Function


    ''' <summary>
    ''' The location is passed ByRef and clamped into the map, so callers receive the clamped
    ''' coordinate as their destination.
    ''' </summary>
    Public Function ftnLocationUnexploredAndReachable(ByRef tmcLocation As typeMapCoordinate) As Boolean

        ftnLocationUnexploredAndReachable = False

        tmcLocation = ftnCheckMapArrayLimits(tmcLocation)

        If ftnLocationUnexplored(tmcLocation) = True AndAlso ftnLocationReachable(tmcLocation) _
        Then ftnLocationUnexploredAndReachable = True

    End Function

    ''' <summary>
    ''' Unexplored means not inside a wall and every cell in a plus or minus one inch box, clamped
    ''' into the map, still holds exactly 127. Any mapped reading, free or occupied, changes a cell
    ''' away from 127.
    ''' </summary>
    Public Function ftnLocationUnexplored(ByVal tmcLocation As typeMapCoordinate) As Boolean

        ftnLocationUnexplored = False

        On Error Resume Next

        If ftnInWall(tmcLocation) = False Then

            ftnLocationUnexplored = True

            Dim tmcWorkLocation As typeMapCoordinate
            For intX As Integer = tmcLocation.X - sngOneInch To tmcLocation.X + sngOneInch
                For intY As Integer = tmcLocation.Y - sngOneInch To tmcLocation.Y + sngOneInch


                    tmcWorkLocation = ftnConvertToTMC(intX, intY)
                    tmcWorkLocation = ftnCheckMapArrayLimits(tmcWorkLocation)


                    If byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) <> 127 Then

                        ftnLocationUnexplored = False

                    End If

                Next
            Next
        End If
    End Function

    ''' <summary>
    ''' byteNavigationMap holds only 0 or 255, so the first test passes only for free cells.
    ''' </summary>
    Public Function ftnLocationReachable(ByVal tmcLocationToCheck As typeMapCoordinate) As Boolean

        ftnLocationReachable = False

        subCheckMapArrayLimits(tmcLocationToCheck.X, tmcLocationToCheck.Y)

        Dim tmcWorkLocation As typeMapCoordinate
        ' The target must be free in the navigation map and have at least one raw cell under 120
        ' in the four corner boxes offset 2 to 3 inches, each cell held inside the map as
        ' ftnLocationUnexplored does.
        If byteNavigationMap(tmcLocationToCheck.X, tmcLocationToCheck.Y) < 120 Then

            For intCheckboxX As Integer = sngTwoInches To ftnInchesToMapUnits(3)
                subDoEventsIfMainThread()
                For intCheckboxY As Integer = sngTwoInches To ftnInchesToMapUnits(3)


                    tmcWorkLocation = ftnCheckMapArrayLimits(ftnConvertToTMC(tmcLocationToCheck.X + intCheckboxX, tmcLocationToCheck.Y + intCheckboxY))
                    If byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) < 120 Then ftnLocationReachable = True
                    tmcWorkLocation = ftnCheckMapArrayLimits(ftnConvertToTMC(tmcLocationToCheck.X - intCheckboxX, tmcLocationToCheck.Y + intCheckboxY))
                    If byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) < 120 Then ftnLocationReachable = True
                    tmcWorkLocation = ftnCheckMapArrayLimits(ftnConvertToTMC(tmcLocationToCheck.X + intCheckboxX, tmcLocationToCheck.Y - intCheckboxY))
                    If byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) < 120 Then ftnLocationReachable = True
                    tmcWorkLocation = ftnCheckMapArrayLimits(ftnConvertToTMC(tmcLocationToCheck.X - intCheckboxX, tmcLocationToCheck.Y - intCheckboxY))
                    If byteSlamRawMapArray(tmcWorkLocation.X, tmcWorkLocation.Y) < 120 Then ftnLocationReachable = True

                Next
            Next

        End If


    End Function

    ''' <summary>
    ''' Called from subUpdateSlamMap_AllRangeMeasurements before any readings are applied.
    ''' </summary>
    Public Sub subPushSlamRecords()

    End Sub

    ''' <summary>
    ''' Called from ftnLocalizeSlam after each good-localization map update.
    ''' </summary>
    Public Sub subConvertMapToStraightLines()

    End Sub


End Module
End Namespace
