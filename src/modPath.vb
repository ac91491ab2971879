Namespace TorreRio

Module modPath

#Region "Declarations =================================================="

    ''' <summary>
    ''' Flags which cost values have been written into intPathArray, indexed by the cost itself, so
    ''' the wave can skip levels that no cell holds. Cleared at the start of each search.
    ''' </summary>
    Private boolCostIsUsed(65535) As Boolean

#End Region

    '  The controlling subroutine for the path planning functionality
    Public Sub subGeneratePathArray()
        '  This path planning algorithm uses a wave-front algorithm.

        '  Eliminate all existing content in the location path matrix
        ReDim intPathArray(intMapWidth, intMapHeight)

        '  Set the driving status string
        strStatusDriving = CStr(intDrivingSequenceNumber) & " : Generating Path Matrix "

        '  Assign each cell its base value from its clearance to the nearest wall
        For intX_i = 0 To intMapWidth
            ' Bounds are inclusive, matching the ReDim above.
            For intY_i = 0 To intMapHeight
                ' The nearer a reachable cell is to a wall, the higher its base cost. Example:
                ' with intTotallySafeDistanceFromWallSquared at 100, a cell at squared distance 64
                ' costs CInt(Sqrt(36)) = 6. At 100 or more it costs 8 for grey space, otherwise 0.
                Dim intDistanceSquaredFromObstacle_i As Integer =
                    intDistanceFromWallSquaredArray(intBestParticle, intX_i, intY_i)

                '  Set all locations at or below the hard wall to be not traversable
                If boolOccupiedCell(intBestParticle, intX_i, intY_i) Then
                    ' Both blocked values, 65535 here and 61439 below, exceed 512, so
                    ' subUpdateCellNeighbors never lets the wave enter them.
                    intPathArray(intX_i, intY_i) = 65535

                    '  Set all locations nearer than the robot's radius to be not traversable
                ElseIf intDistanceSquaredFromObstacle_i < sngBotRadiusSquared Then
                    '  Set location as having too little clearance
                    intPathArray(intX_i, intY_i) = 61439

                    '  Set all locations reachable, but less than the totally safe distance from a wall,
                    '  to a transitional value based on the distance from the wall
                ElseIf intDistanceSquaredFromObstacle_i < intTotallySafeDistanceFromWallSquared Then
                    '  Reduce the value of the potential path based on the clearance from the wall
                    intPathArray(intX_i, intY_i) =
                        CInt(System.Math.Sqrt(intTotallySafeDistanceFromWallSquared - intDistanceSquaredFromObstacle_i))

                    '  If location is a grey space then penalize the path that passes through the location
                ElseIf boolGreySpace(intX_i, intY_i) Then
                    ' The wave carries each cell's total forward, so every grey cell adds 8 to the
                    ' cost of any path through it.
                    intPathArray(intX_i, intY_i) = 8

                Else
                    '  Set remaining locations to open space without any cost
                    intPathArray(intX_i, intY_i) = 0
                End If

            Next intY_i
        Next intX_i

    End Sub

    Public Function ftnFindPathToDestination(ByRef tmcDestination As typeMapCoordinate,
                                             ByRef tmcStartLocation As typeMapCoordinate) As Boolean
        Dim intDestinationReachable_i As Boolean = False

        Try

            Dim intCurrentLocationCost_i As Integer

            strStatusDriving = CStr(intDrivingSequenceNumber) & " : Finding Path to Destination "

            '  Set the value for a location at the destination that represents the initial step cost
            intCurrentLocationCost_i = 4097

            '  Set path to the target destination to the initial step cost
            ReDim boolCostIsUsed(65535)
            ' Wave costs start at 4097, above every base value that can be expanded (512 or less),
            ' so wave and base values never overlap. The destination is not flagged in
            ' boolCostIsUsed; it is expanded because the current cost starts at this value.
            intPathArray(tmcDestination.X, tmcDestination.Y) = intCurrentLocationCost_i

            '  Allow at most five seconds for the path search
            Dim dtStopTime_i As DateTime = Now.AddSeconds(5)

            '  First localize
            If intDistanceFromWallSquaredArray(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < sngBotRadiusSquared Then

                ' The pose is within the robot radius of a wall, so the uncertainty is widened and
                ' the robot relocalized. If it is stationary and still inside, it backs up 6 and
                ' tries again, and after that falls back to lost recovery.
                tbpBotPose.LocationUncertainty.X += 6
                tbpBotPose.LocationUncertainty.Y += 6
                tbpBotPose.OrientationUncertainty += 45
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)

                If Not tmiMoveInfo.boolBotIsMoving And intDistanceFromWallSquaredArray(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < sngBotRadiusSquared Then
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)

                    tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                    If Not tmiMoveInfo.boolBotIsMoving And intDistanceFromWallSquaredArray(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < sngBotRadiusSquared Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " =================  ERROR:  Robot is in wall!")

                        tbpBotPose.LocationUncertainty.X += 16
                        tbpBotPose.LocationUncertainty.Y += 16
                        tbpBotPose.OrientationUncertainty += 45
                        tbpBotPose = ftnLostRecoveryTop(tbpBotPose)

                    End If
                End If
            End If

            '  Update path until either the intCurrentLocation is reached or no path can 
            '  be found
            ' Before the wave only the destination holds 4097, so a higher start value marks a
            ' blocked start cell.
            Dim boolStartBlocked_i As Boolean = intPathArray(tmcStartLocation.X, tmcStartLocation.Y) > 4097
            While (intPathArray(tmcStartLocation.X, tmcStartLocation.Y) < 4096) And (Now < dtStopTime_i) And (intCurrentLocationCost_i < 65535)
                subUpdatePathStep(intCurrentLocationCost_i)
            End While

            ' Reaching 65535 means no flagged cost level remained. Any of these conditions reports the
            ' destination unreachable and sets boolStop, which also ends the loop in
            ' ftnFindTargetPoseTurnAndFwd.
            If boolStartBlocked_i Or (intCurrentLocationCost_i >= 65535) Or (Now >= dtStopTime_i) Then
                strStatusDriving = CStr(intDrivingSequenceNumber) & " : Invalid Destination. -"
                If Not boolSlam Then subSpeak("play phrase 'ERROR! Will Robinson, ERROR!'")
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFindPathToDestination: =================  ERROR:  Invalid Destination :  " _
                                      & CStr(tmcDestination.X) & ", " & CStr(tmcDestination.Y))

                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFindPathToDestination: =================  intCurrentLocationCost / constMaxPathCost  " _
                                      & CStr(intCurrentLocationCost_i) & ", " & CStr(65535))
                boolStop = True
                intDestinationReachable_i = False
            Else
                '  Fill in the gradients in the Path Array
                Dim intCount_i As Integer = 0

                ' Keeps spreading for up to 64 more cost levels after the start is reached. Cells
                ' the wave never reached keep their base values, which are all below 4096 and so
                ' lower than any wave cost, and ftnLowestValueNeighbor would pick them first. The
                ' extra levels give the cells around the start wave values too.
                While Not (intCurrentLocationCost_i = 65535) And (intCount_i < 64)

                    intCount_i = intCount_i + 1

                    subUpdatePathStep(intCurrentLocationCost_i)
                End While
                intDestinationReachable_i = True
            End If
        Catch Excep As Exception
            ' An exception returns False without setting boolStop.
            frmDebug.subWriteLogs(" EXCEPTION in ftnFindPathToDestination :  " & Excep.ToString)
        End Try
        Return intDestinationReachable_i
    End Function

    ''' <summary>
    ''' Expands every interior cell holding exactly the current cost, then moves
    ''' intCurrentLocationCost to the next value flagged in boolCostIsUsed, or to 65535 when none is
    ''' left. Base costs are added to wave costs, so the used values have gaps, and skipping them
    ''' avoids full-map scans that find nothing. Border cells are never expanded, which keeps the
    ''' neighbour lookups inside intPathArray.
    ''' </summary>
    Public Sub subUpdatePathStep(ByRef intCurrentLocationCost As Integer)
        Dim intNextLocationCost_i As Integer = intCurrentLocationCost + 1

        For X_i = 1 To intMapWidth - 2
            For Y_i = 1 To intMapHeight - 2
                If intPathArray(X_i, Y_i) = intCurrentLocationCost Then
                    subUpdateCellNeighbors(X_i, Y_i, intNextLocationCost_i)
                End If
            Next
        Next
        intCurrentLocationCost = intCurrentLocationCost + 1
        While Not (boolCostIsUsed(intCurrentLocationCost)) And
              (Not (intCurrentLocationCost = 65535))
            intCurrentLocationCost = intCurrentLocationCost + 1
        End While
    End Sub

    ''' <summary>
    ''' Adds the wave cost to each neighbour's base value. Only base values of 512 or less are
    ''' expanded, so cells set to 61439 or 65535 never join the wave. Every wave value is at least
    ''' 4098, so a reached cell is never written again and the first cost level to reach it wins.
    ''' Example: from a cell at 4097, a north neighbour with base 6 becomes 4104 and a diagonal
    ''' neighbour with base 0 becomes 4099. The caller must pass a cell at least one away from every
    ''' edge.
    ''' </summary>
    Public Sub subUpdateCellNeighbors(ByRef intX As Integer, ByRef intY As Integer, intNextLocationCost As Integer)
        '  First fill in the NESW cells as they are a distance of one from the starting cell
        '  First North Neighbor
        If intPathArray(intX, intY - 1) <= 512 Then
            intPathArray(intX, intY - 1) += intNextLocationCost
            boolCostIsUsed(intPathArray(intX, intY - 1)) = True
        End If
        '  Then South Neighbor
        If intPathArray(intX, intY + 1) <= 512 Then
            intPathArray(intX, intY + 1) += intNextLocationCost
            boolCostIsUsed(intPathArray(intX, intY + 1)) = True
        End If

        '  Then West Neighbor
        If intPathArray(intX - 1, intY) <= 512 Then
            intPathArray(intX - 1, intY) += intNextLocationCost
            boolCostIsUsed(intPathArray(intX - 1, intY)) = True
        End If

        '  Then East Neighbor
        If intPathArray(intX + 1, intY) <= 512 Then
            intPathArray(intX + 1, intY) += intNextLocationCost
            boolCostIsUsed(intPathArray(intX + 1, intY)) = True
        End If

        ' intNextLocationCost is passed by value, so this extra step for the diagonals does not
        ' reach the caller.
        intNextLocationCost += 1

        '  Now fill in the NE, NW, SE and SW Cells as they are one step farther from the starting cell
        For I_intX = intX - 1 To intX + 1 Step 2
            For I_intY = intY - 1 To intY + 1 Step 2
                If intPathArray(I_intX, I_intY) <= 512 Then
                    intPathArray(I_intX, I_intY) += intNextLocationCost
                    boolCostIsUsed(intPathArray(I_intX, I_intY)) = True
                End If
            Next
        Next

    End Sub

    'This function selects the lowest value neighbor to where the robot is currently standing
    Public Function ftnLowestValueNeighbor(ByRef tmcCurrentLocation As typeMapCoordinate) As typeMapCoordinate
        ' Checks all nine cells, including the current one, with no bounds check, so the location
        ' must not lie on the map edge. Returns the current location when no cell is strictly
        ' lower, as at the destination. When two cells tie, the one found first in scan order is
        ' kept.
        Dim tmcDestinationCell_i As typeMapCoordinate = tmcCurrentLocation
        Dim intDestinationCellLocation_i As Integer =
            intPathArray(tmcCurrentLocation.X, tmcCurrentLocation.Y)

        '  Get the path of every possible destination relative to the current location
        '  When the destination cell is traversible and has lower value than one already 
        '  found then select the new traversible location with the lower value
        For I_intX = tmcCurrentLocation.X - 1 To tmcCurrentLocation.X + 1

            For I_intY = tmcCurrentLocation.Y - 1 To tmcCurrentLocation.Y + 1

                Dim intCellValue_i As Integer = intPathArray(I_intX, I_intY)

                If intCellValue_i < intDestinationCellLocation_i Then
                    tmcDestinationCell_i.X = I_intX
                    tmcDestinationCell_i.Y = I_intY
                    intDestinationCellLocation_i = intCellValue_i
                End If
            Next
        Next
        Return tmcDestinationCell_i
    End Function

    Public Function ftnFindTargetPose(ByRef tbpEstimatedPose As typeBotPose,
                                      ByRef tmcDestination As typeMapCoordinate) As typeBotPose
        Dim tbpTargetPoseTurnAndFwd_i As typeBotPose
        If tmiMoveInfo.boolBotIsMoving Then
            tbpTargetPoseTurnAndFwd_i = tbpEstimatedPose
        Else
            tbpTargetPoseTurnAndFwd_i = ftnFindTargetPoseTurnAndFwd(tbpEstimatedPose, tmcDestination)
        End If
        Dim tbpTargetPoseCurve_i As typeBotPose = ftnFindTargetPoseCurve(tbpEstimatedPose, tmcDestination)
        Dim tbpTargetPose_i As typeBotPose
        If tmiMoveInfo.boolBotIsMoving Then
            tbpTargetPose_i = tbpTargetPoseCurve_i
        Else
            ' A lower path value means fewer cost levels from the destination, and a tie goes to
            ' turn-and-forward. While moving only the curve is used, because the turn-and-forward
            ' pose is then just the estimated pose.
            If intPathArray(tbpTargetPoseCurve_i.Location.X, tbpTargetPoseCurve_i.Location.Y) <
                intPathArray(tbpTargetPoseTurnAndFwd_i.Location.X, tbpTargetPoseTurnAndFwd_i.Location.Y) Then
                tbpTargetPose_i = tbpTargetPoseCurve_i
            Else
                tbpTargetPose_i = tbpTargetPoseTurnAndFwd_i
            End If
        End If
        If boolDebugPath Or (boolDebugCC And tmiMoveInfo.boolBotIsMoving) Or boolDebugDR Then
            frmDebug.subWriteLogs(vbCrLf & vbCrLf & ftnElapsedTimeS() & " ======================= ftnFindTargetPose ==============================================")
            frmDebug.subWriteShortPose(" ftnFindTargetPose: tbpEstimatedPose ", tbpEstimatedPose)
            frmDebug.subWriteShortPose(" ftnFindTargetPose: tbpTargetPoseTurnAndFwd ", tbpTargetPoseTurnAndFwd_i)
            frmDebug.subWriteShortPose(" ftnFindTargetPose:  tbpTargetPoseCurve", tbpTargetPoseCurve_i)
            frmDebug.subWriteShortPose(" ftnFindTargetPose:  tbpTargetPoseCurve", tbpTargetPoseCurve_i)
            Dim sngRadius_i As Single, boolClockwise_i As Boolean, tmcCenterOfRotation_i As typeMapCoordinate,
                sngCentralAngle_i As Single, sngArcLength_i As Single
            subDeriveCurveVariables(
                tbpEstimatedPose, tbpTargetPoseCurve_i, sngRadius_i, boolClockwise_i, tmcCenterOfRotation_i,
                sngCentralAngle_i, sngArcLength_i)
            frmDebug.subWriteLogs(" ftnFindTargetPose: Curve Degrees per inch " &
                                  CStr(Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation -
                                      tbpTargetPoseCurve_i.Orientation)) / sngArcLength_i))
            frmDebug.subWriteShortPose(" ftnFindTargetPose : ftnFindTargetPose = ", tbpTargetPose_i)
        End If
        Return tbpTargetPose_i
    End Function

    Public Function ftnFindTargetPoseTurnAndFwd(tbpEstimatedPose As typeBotPose,
                                                ByRef tmcDestination As typeMapCoordinate) As typeBotPose
        ' tbpEstimatedPose is passed by value, so the orientation set below changes only this
        ' walk.
        Dim tbpLastPose As typeBotPose = tbpEstimatedPose
        Dim tbpRunningPose As typeBotPose = tbpEstimatedPose
        ' Follows the descent one cell at a time, aiming the start pose at each new cell, and
        ' returns the last cell that could be reached in a straight line. If the first step
        ' already fails, the start pose is returned unchanged. When the loop ends on the
        ' destination, the pose returned is the cell before it.
        Do
            tbpLastPose = tbpRunningPose
            'Find next step in path to destination
            tbpRunningPose.Location = ftnLowestValueNeighbor(tbpRunningPose.Location)
            'Find the direction from current location to next step.
            tbpRunningPose.Orientation = ftnP1ToP2Angle(tbpEstimatedPose.Location, tbpRunningPose.Location)
            tbpEstimatedPose.Orientation = tbpRunningPose.Orientation 'The rotation will occur here.

        Loop Until boolStop Or
                   Not ftnFwdSafePath(tbpEstimatedPose, tbpRunningPose.Location) Or
                   (tbpRunningPose.Location.X = tmcDestination.X And tbpRunningPose.Location.Y = tmcDestination.Y)
        If boolDebugPath Then
            frmDebug.subWriteLogs(vbCrLf & "ftnFindTargetPoseTurnAndFwd : tbpEstimatedPose= " & CStr(tbpEstimatedPose.Location.X) & ", " &
                                  CStr(tbpEstimatedPose.Location.Y) & "  at " & CStr(tbpEstimatedPose.Orientation))
            frmDebug.subWriteLogs("ftnFindTargetPoseTurnAndFwd : tmcDestination= " & CStr(tmcDestination.X) & ", " & CStr(tmcDestination.Y))
            frmDebug.subWriteLogs("ftnFindTargetPoseTurnAndFwd : ftnFindTargetPoseCurve = " & CStr(tbpLastPose.Location.X) & ", " &
                                      CStr(tbpLastPose.Location.Y) & "  at " & CStr(tbpLastPose.Orientation))

        End If
        Return tbpLastPose
    End Function

    Public Function ftnFindTargetPoseCurve(ByRef tbpEstimatedPose As typeBotPose,
                                           ByRef tmcDestination As typeMapCoordinate) As typeBotPose
        Dim tbpTargetPose_i As typeBotPose = tbpEstimatedPose

        '  This approach is better called a *cheating* curve.  The only changes in
        '  orientation are due to the change in location.  It is *cheating* in that it 
        '  doesn't consider steering *time*.  That is, if there is a change in orientation
        '  that would not be likely because of the steering requirements, the robot will
        '  still do it.

        tbpTargetPose_i = tbpEstimatedPose
        ' Skips four cells before the first check, then advances two at a time, keeping the
        ' farthest cell whose arc is safe. The search ends at the destination or after eleven
        ' failures in a row.
        Dim tmcLastLocation_i As typeMapCoordinate = tbpEstimatedPose.Location
        'Skip past all locations that are prep for next fwd segment, locations that are vacuous to the curve calc.
        tmcLastLocation_i = ftnLowestValueNeighbor(tmcLastLocation_i)
        tmcLastLocation_i = ftnLowestValueNeighbor(tmcLastLocation_i)
        tmcLastLocation_i = ftnLowestValueNeighbor(tmcLastLocation_i)
        tmcLastLocation_i = ftnLowestValueNeighbor(tmcLastLocation_i)

        Dim intFailCount_i As Single = 0S

        If ftnCurveSafePath(tbpEstimatedPose, tmcLastLocation_i) Then
            tbpTargetPose_i.Location = tmcLastLocation_i
        End If

        Do

            tmcLastLocation_i = ftnLowestValueNeighbor(tmcLastLocation_i)
            tmcLastLocation_i = ftnLowestValueNeighbor(tmcLastLocation_i)
            If ftnCurveSafePath(tbpEstimatedPose, tmcLastLocation_i) Then
                intFailCount_i = 0S
                tbpTargetPose_i.Location = tmcLastLocation_i
            Else
                intFailCount_i += 1S
            End If
        Loop Until (tmcLastLocation_i.X = tmcDestination.X AndAlso tmcLastLocation_i.Y = tmcDestination.Y) OrElse (intFailCount_i > 10)

        'Derive the curve radius from a pose that jumps to the end of the move.
        tbpTargetPose_i = ftnCurve_DR(tbpEstimatedPose, 99999, tbpTargetPose_i, False)

        If boolDebugPath OrElse (boolDebugCC AndAlso tmiMoveInfo.boolBotIsMoving) Then
            frmDebug.subWriteLogs(vbCrLf & " ===================================  ftnFindTargetPoseCurve End ============================")
            frmDebug.subWriteLogs(": : tbpEstimatedPose= " & CStr(tbpEstimatedPose.Location.X) & ", " & CStr(tbpEstimatedPose.Location.Y) & "  at " & CStr(tbpEstimatedPose.Orientation))
            frmDebug.subWriteLogs(": : ftnFindTargetPoseCurve = " & CStr(tbpTargetPose_i.Location.X) & ", " & CStr(tbpTargetPose_i.Location.Y) & "  at " & CStr(tbpTargetPose_i.Orientation))
            frmDebug.subWriteLogs(": : sngBotLinearVelocityPlanned= " & CStr(sngBotLinearVelocityPlanned))

            Dim sngRadius_i As Single, boolClockwise_i As Boolean, tmcCenterOfRotation_i As typeMapCoordinate, sngCentralAngle_i As Single, sngArcLength_i As Single
            subDeriveCurveVariables(tbpEstimatedPose, tbpTargetPose_i, sngRadius_i, boolClockwise_i, tmcCenterOfRotation_i, sngCentralAngle_i, sngArcLength_i)

            frmDebug.subWriteLogs(": : sngRadius / sngCentralAngle / sngArcLength = " & CStr(sngRadius_i) & ", " & CStr(sngCentralAngle_i) & " ,  " & CStr(sngArcLength_i))
            frmDebug.subWriteLogs(": : tmcCenterOfRotation = " & CStr(tmcCenterOfRotation_i.X) & ", " & CStr(tmcCenterOfRotation_i.Y))
            frmDebug.subWriteLogs(": : boolClockwise = " & CStr(boolClockwise_i))

        ElseIf boolDebugDR Then
            frmDebug.subWriteLogs(vbCrLf & "ftnFindTargetPoseCurve : tbpEstimatedPose= " & CStr(tbpEstimatedPose.Location.X) & ", " & CStr(tbpEstimatedPose.Location.Y) & "  at " & CStr(tbpEstimatedPose.Orientation))
            frmDebug.subWriteLogs("ftnFindTargetPoseCurve : tmcDestination= " & CStr(tmcDestination.X) & ", " & CStr(tmcDestination.Y))
            frmDebug.subWriteLogs("ftnFindTargetPoseCurve : ftnFindTargetPoseCurve = " & CStr(tbpTargetPose_i.Location.X) & ", " & CStr(tbpTargetPose_i.Location.Y) & "  at " & CStr(tbpTargetPose_i.Orientation))
        End If
        Return tbpTargetPose_i
    End Function

    ''' <summary>
    ''' While moving, only a curve or a halt is possible. When standing, a straight move is
    ''' preferred, then a curve, then a turn when more than 1 degree is needed.
    ''' </summary>
    Public Function ftnTypeOfMove(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As TypeOfMove
        If tmiMoveInfo.boolBotIsMoving Then
            If ftnCurveSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then
                Return TypeOfMove.CURVE
            Else
                Return TypeOfMove.HALT
            End If
        Else
            If ftnFwdSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then
                Return TypeOfMove.FWD
            ElseIf ftnCurveSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then
                Return TypeOfMove.CURVE
            ElseIf Math.Abs(ftnTurnAngle(tbpEstimatedPose, tbpTargetPose.Location)) > 1 Then
                Return TypeOfMove.TURN
            Else
                Return TypeOfMove.HALT
            End If
        End If

    End Function

    'IF turn angle and translate exceed error then turn
    Public Function ftnTargetRequiresTurn(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcTargetLocation As typeMapCoordinate) As Boolean
        Dim boolResult_i As Boolean = False

        Dim tbpTargetPose_i As typeBotPose = tbpEstimatedPose
        tbpTargetPose_i.Location = tmcTargetLocation

        Dim sngDeltaTurn_i As Single = ftnTurnAngleV2(tbpEstimatedPose, tbpTargetPose_i)

        ' A target on the current cell always needs a turn, which makes ftnFwdSafePath return
        ' False for it. A target off the current cell needs a turn when the lateral miss, distance
        ' times the sine of the turn, exceeds 3. Example: 20 away at 10 degrees misses by about
        ' 3.5 and needs a turn, while 10 away at 8 degrees misses by about 1.4 and does not.
        ' 0.017453 converts degrees to radians for Sin.
        If tbpEstimatedPose.Location.X = tmcTargetLocation.X And tbpEstimatedPose.Location.Y = tmcTargetLocation.Y Then
            boolResult_i = True
        ElseIf CSng(ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tmcTargetLocation) * Math.Abs(Math.Sin(sngDeltaTurn_i * 0.017453))) > 3 Then
            boolResult_i = True
        ElseIf Math.Abs(sngDeltaTurn_i) > 10 Then
            boolResult_i = True
        End If
        Return boolResult_i
    End Function

    Public Function ftnFwdSafePath(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcTargetLocation As typeMapCoordinate) As Boolean
        If boolDebugPath Then
            frmDebug.subWriteLogs(vbCrLf & ">>>ftnFwdSafePath : tbpEstimatedPose= " & CStr(tbpEstimatedPose.Location.X) & ", " & CStr(tbpEstimatedPose.Location.Y) & " at " & CStr(tbpEstimatedPose.Orientation))
            frmDebug.subWriteLogs(">>>ftnFwdSafePath : tmcTargetLocation= " & CStr(tmcTargetLocation.X) & ", " & CStr(tmcTargetLocation.Y))
        End If

        '  Is this going to call for a turn.  If so then return a false.  The next iteration will take care of whatever movement there needs to be
        '  If not then walk the straight line to the target and check every location on it
        ftnFwdSafePath = True
        If ftnTargetRequiresTurn(tbpEstimatedPose, tmcTargetLocation) Then
            ftnFwdSafePath = False
        Else
            Dim intDeltaX_i As Integer = tbpEstimatedPose.Location.X - tmcTargetLocation.X
            Dim intDeltaY_i As Integer = tbpEstimatedPose.Location.Y - tmcTargetLocation.Y
            Dim intLocationCounter_i As Integer

            ' Targets within the robot radius plus 2 pass without checking any cell. Example: a
            ' radius of 8 allows a squared distance up to 100.
            If (intDeltaX_i * intDeltaX_i + intDeltaY_i * intDeltaY_i) > (sngBotRadius + 2) * (sngBotRadius + 2) Then
                Dim tmcLastLocation_i = ftnFirstPointOnLine(tbpEstimatedPose.Location, tmcTargetLocation)

                Dim intX_i As Integer = tmcLastLocation_i.X
                Dim intY_i As Integer = tmcLastLocation_i.Y
                ' Steps cell by cell with Bresenham's error test. Err, dx, dy, sx and sy are not
                ' declared in this function and must already hold the line state from the start
                ' toward the target. The step count is passed on as the distance from the start.
                Do
                    e2 = 2 * Err
                    If e2 > -dy Then
                        Err -= dy
                        intX_i += sx
                    End If
                    If e2 < dx Then
                        Err += dx
                        intY_i += sy
                    End If
                    intLocationCounter_i += 1

                    ftnFwdSafePath = ftnSafeLocationForMove(tbpEstimatedPose, intX_i, intY_i, intLocationCounter_i)

                Loop Until (tmcTargetLocation.X = intX_i AndAlso tmcTargetLocation.Y = intY_i) OrElse (Not ftnFwdSafePath)
            End If
        End If
        If boolDebugPath Then
            frmDebug.subWriteLogs(">>>ftnFwdSafePath : ftnFwdSafePath = " & ftnFwdSafePath.ToString)
        End If

    End Function

    ''' <summary>
    ''' Returns False unless an ER1 or GBot is selected outside SLAM, the target is more than 3
    ''' cells away (squared distance over 9), the turn is at most 90 degrees, and the arc passes the
    ''' rate, length and 120-degree limits.
    ''' </summary>
    Public Function ftnCurveSafePath(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcTargetLocation As typeMapCoordinate) As Boolean

        Dim bolResult_i As Boolean = False

        '  Curves are only considered for the ER1 or GBot platforms outside SLAM

        If (boolER1Selected OrElse boolGBotSelected) AndAlso (Not boolSlam) Then

            Dim intDeltaX_i As Integer = tbpEstimatedPose.Location.X - tmcTargetLocation.X

            Dim intDeltaY_i As Integer = tbpEstimatedPose.Location.Y - tmcTargetLocation.Y

            Dim intAngleDifference_i As Integer
            intAngleDifference_i = CInt(Math.Abs(ftnTurnAngle(tbpEstimatedPose, tmcTargetLocation)))

            '  Only consider doing a non-fwd curve if the target location is greater than one square away
            '  AND requires an angle change of less than 90 degrees because the central angle maxes out at 
            '  90 degrees.
            If (intDeltaX_i * intDeltaX_i + intDeltaY_i * intDeltaY_i > 9) And (intAngleDifference_i <= 90) Then
                Dim tbpTargetPose_i As typeBotPose = tbpEstimatedPose
                tbpTargetPose_i.Location = tmcTargetLocation

                '  Get all the curve variables
                Dim sngRadius_i As Single, boolClockwise_i As Boolean, tmcCenterOfRotation_i As typeMapCoordinate, sngCentralAngle_i As Single, sngArcLength_i As Single
                subDeriveCurveVariables(tbpEstimatedPose, tbpTargetPose_i, sngRadius_i, boolClockwise_i, tmcCenterOfRotation_i, sngCentralAngle_i, sngArcLength_i)

                '  Create pose for the end of the arc
                tbpTargetPose_i = ftnCurvePoseDR(tbpEstimatedPose, sngArcLength_i, sngRadius_i, boolClockwise_i, tmcCenterOfRotation_i, sngCentralAngle_i, sngArcLength_i, False)
                ' Keeps the heading from the dead-reckoned arc end but puts the location back on
                ' the target cell.
                tbpTargetPose_i.Location = tmcTargetLocation

                If boolDebugPath Then
                    frmDebug.subWriteLogs(vbCrLf & "============ ftnCurveSafePath =======")
                    frmDebug.subWriteLogs(": :     ftnCurveSafePath:  tbpEstimatedPose= " & CStr(tbpEstimatedPose.Location.X) & ", " & CStr(tbpEstimatedPose.Location.Y) & "  at " & CStr(tbpEstimatedPose.Orientation))
                    frmDebug.subWriteShortPose(": :     ftnCurveSafePath:  tbpTargetPose", tbpTargetPose_i)
                    frmDebug.subWriteLogs(": :     ftnCurveSafePath:  sngArcLength= " & CStr(sngArcLength_i))

                End If

                '  The orientation change per inch must stay within the turning rate allowed at the planned linear velocity
                If Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation - tbpTargetPose_i.Orientation)) / sngArcLength_i <
                            (0.35 * sngBotLinearVelocityMax * sngBotLinearVelocityMax / sngBotLinearVelocityPlanned) Then

                    If (sngArcLength_i < sngMaxTravel_i) And (Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation - tbpTargetPose_i.Orientation)) < 120S) Then

                        Dim sngDeltaArcLength_i As Single = 0S
                        Dim tmcLastLocation_i As typeMapCoordinate
                        '  Step along the curve checking each location
                        Do
                            ' Checks every 4 units along the arc. Math.Min makes the last check
                            ' land exactly on the arc end. The result is that of the last check,
                            ' so it is False as soon as one location is unsafe.
                            sngDeltaArcLength_i = Math.Min(sngDeltaArcLength_i + 4, sngArcLength_i)
                            tmcLastLocation_i = ftnCurveLocationDR(tbpEstimatedPose, sngDeltaArcLength_i, sngRadius_i, boolClockwise_i, tmcCenterOfRotation_i, sngCentralAngle_i, sngArcLength_i)
                            bolResult_i = ftnSafeLocationForMove(tbpEstimatedPose, tmcLastLocation_i.X, tmcLastLocation_i.Y, sngDeltaArcLength_i)
                        Loop Until (sngDeltaArcLength_i >= sngArcLength_i) OrElse (Not bolResult_i)
                    ElseIf boolDebugPath OrElse (boolDebugCC AndAlso tmiMoveInfo.boolBotIsMoving) Then
                        frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " ftnCurveSafePath :  Exceeds max orientation change or arc length ")
                    End If
                ElseIf boolDebugPath OrElse (boolDebugCC AndAlso tmiMoveInfo.boolBotIsMoving) Then
                    frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " ftnCurveSafePath :  Exceeds max orientation change per inch")
                End If
            End If
        End If
        Return bolResult_i
    End Function

    ''' <summary>
    ''' Cells in boolNoGo always fail. Cells at least intSaferDistanceFromWallSquared from a wall
    ''' always pass. A nearer cell passes while moving if it keeps the safe distance or is no nearer
    ''' a wall than the start. While stationary it passes only within one robot diameter of the
    ''' start and only if it is no nearer a wall than the start, so a robot parked near a wall may
    ''' pull away but not close in.
    ''' </summary>
    Public Function ftnSafeLocationForMove(ByRef tbpStartPose As typeBotPose, ByRef intCheckLocationX As Integer, ByRef intCheckLocationY As Integer, ByRef sngDistanceFromStart As Single) As Boolean
        ftnSafeLocationForMove = Not boolNoGo(intCheckLocationX, intCheckLocationY)
        If ftnSafeLocationForMove Then
            Dim intDistanceFromWallSquared_i As Integer = intDistanceFromWallSquaredArray(intBestParticle, intCheckLocationX, intCheckLocationY)
            If intDistanceFromWallSquared_i < intSaferDistanceFromWallSquared Then
                If tmiMoveInfo.boolBotIsMoving Then
                    ftnSafeLocationForMove = intDistanceFromWallSquared_i >= intSafeDistanceFromWallSquared OrElse intDistanceFromWallSquared_i >= intDistanceFromWallSquaredArray(intBestParticle, tbpStartPose.Location.X, tbpStartPose.Location.Y)
                Else
                    If sngDistanceFromStart < sngBotDiameter Then
                        ftnSafeLocationForMove = intDistanceFromWallSquared_i >= intDistanceFromWallSquaredArray(intBestParticle, tbpStartPose.Location.X, tbpStartPose.Location.Y)
                    Else
                        ftnSafeLocationForMove = False
                    End If
                End If
            End If
        End If
    End Function

End Module
End Namespace
