' Plans a route across the navigation grid and chooses how far the robot can drive along it in one
' move. subGeneratePathMatrix turns byteNavigationMap into base values in intPathArray.
' ftnGeneratePathCosts then spreads costs of 4097 and up outward from the destination until the
' start cell gets one. ftnLowestValueNeighbor and ftnNextLocationRequiringTurn walk downhill
' through those costs, and ftnFindTargetPose tests each turn point with the forward or XY
' clearance checks, which sample points through ftnSafeLocationForMove. The matrix must be rebuilt
' before each spread, because spreading overwrites the base values in place.
Imports TorreRio.modPublicDeclarations


Namespace TorreRio
Module modNavigationPath
    Dim sngTurnAngle As Single
    ''' <summary>
    ''' Highest base value a cell may hold and still take a cost. The near-wall marker 61439 and the
    ''' wall marker 65535 lie far above it, so those cells are never reached.
    ''' </summary>
    Const constNearWall As Integer = 512	'512
    ''' <summary>
    ''' Limit read by subUpdateCell. Each search sets it to constNearWall, or one higher when the
    ''' robot's location is in a wall.
    ''' </summary>
    Dim intMaxThreshold As UInt16
    ''' <summary>
    ''' Indexed by cost value. Marks each cost written during a search so the spreading loop can
    ''' jump straight to the next cost that exists.
    ''' </summary>
    Dim boolCostIsUsed(UInt16.MaxValue) As Boolean

    Public Sub subGeneratePathMatrix()
        ' The upper bounds equal the map dimensions, so each axis has one more entry than the
        ' width or height.
        ReDim intPathArray(intMapWidth, intMapHeight)

        strStatusDriving = intDrivingSequenceNumber & " : Generating Path Matrix "
        frmTorreRioTop.subUpdateStatusLine()

        ' Map values above this threshold but below 32 become no-go cells. For example, a radius
        ' of 6 inches gives 32 - 6 - 0.5 = 25.5 before it is stored.
        byteNoGoNearWallSpaceThreshold = 32 - ftnMapUnitsToInches(sngBotRadius) - 0.5


        Dim byteSpaceValue, byteThreshold As Byte
        ' Values at or above this get 4 added, so routes favour lower-valued cells. The floor of 2
        ' keeps values 0 and 1 free of that penalty.
        byteThreshold = 32 - intBufferSpaceMaxSize
        If byteThreshold < 2 Then
            byteThreshold = 2
        End If
        For intX As Short = 0 To intMapWidth - 0
            For intY As Short = 0 To intMapHeight - 0
                byteSpaceValue = byteNavigationMap(intX, intY)
                ' Resulting base values: 65535 for 255, 61439 for the near-wall band, value + 4
                ' from byteThreshold up, and the raw value below it. Everything except the two
                ' markers stays below 4096, which marks a cell as not yet costed.
                If byteSpaceValue = 255 Then
                    intPathArray(intX, intY) = UInt16.MaxValue
                ElseIf byteSpaceValue > byteNoGoNearWallSpaceThreshold And byteSpaceValue < 32 Then
                    intPathArray(intX, intY) = 61439
                ElseIf byteSpaceValue >= byteThreshold Then
                    intPathArray(intX, intY) = 4 + byteSpaceValue
                Else
                    intPathArray(intX, intY) = byteSpaceValue
                End If
            Next intY
        Next intX
    End Sub

    Public Function ftnGeneratePathCosts(ByVal tmcDestination As typeMapCoordinate, ByVal tmcStartLocation As typeMapCoordinate) As Boolean
        Try
            ftnGeneratePathCosts = True

            strStatusDriving = intDrivingSequenceNumber & " : Finding Path to Destination "
            frmTorreRioTop.subUpdateStatusLine()

            Dim intCurrentLocationCost As UInt16, intNextLocationCost As UInt16
            Dim intX, intY As Short
            ' The scan stops one short of each upper bound, and subUpdateCellNeighbors also skips
            ' the bound itself.
            Dim intXMax As Short = UBound(intPathArray, 1) - 1
            Dim intYMax As Short = UBound(intPathArray, 2) - 1
            ' 4097 is the destination's cost. Every costed cell holds more than 4096, which is how
            ' the other methods tell costs apart from base values.
            intNextLocationCost = 4097
            intMaxThreshold = constNearWall
            If ftnInWall(tbpBotPose.Location) Then intMaxThreshold += 1
            If intPathArray(tmcStartLocation.X, tmcStartLocation.Y) > intMaxThreshold Then intPathArray(tmcStartLocation.X, tmcStartLocation.Y) = intMaxThreshold
            ' Cleared on each search so that flags left by an earlier search are not taken for
            ' frontier costs.
            ReDim boolCostIsUsed(UInt16.MaxValue)
            intPathArray(tmcDestination.X, tmcDestination.Y) = intNextLocationCost
            ' The time limit is checked only when boolSlam is set.
            Dim tsDesiredElapsedTime As Date = Now.AddMilliseconds(30000)
            intCurrentLocationCost = 4096
            ' A start cell already at 4096 or more ends the loop before any spreading. Wall and
            ' no-go start cells were lowered to the spreading limit above so they can take a cost.
            Do Until intPathArray(tmcStartLocation.X, tmcStartLocation.Y) >= 4096 Or boolStop Or intNextLocationCost = UInt16.MaxValue

                ' Each pass expands every cell that holds the current frontier cost. Neighbours
                ' get that cost plus 2 (orthogonal) or plus 3 (diagonal) on top of their base
                ' value. From the destination at 4097, an orthogonal neighbour with base 10
                ' becomes 4109 and a diagonal one becomes 4110.
                For intX = 0 To intXMax
                    For intY = 0 To intYMax
                        If intPathArray(intX, intY) = intNextLocationCost Then
                            Call subUpdateCellNeighbors(intX, intY, intNextLocationCost + 1)
                            intCurrentLocationCost = intNextLocationCost + 1
                        End If
                    Next intY
                Next intX
                intNextLocationCost += 1
                ' Skips cost values that no cell was given. Reaching 65535 means the frontier ran
                ' out before the start cell got a cost.
                Do Until boolCostIsUsed(intNextLocationCost) Or intNextLocationCost = UInt16.MaxValue
                    intNextLocationCost += 1
                Loop
                If boolSlam AndAlso Now > tsDesiredElapsedTime Then Exit Do
            Loop

            ' False means either the start was never reached or the SLAM time limit ran out. A
            ' stop request ends the loop without either and leaves True.
            If intNextLocationCost = UInt16.MaxValue Or (boolSlam And Now > tsDesiredElapsedTime) Then
                ftnGeneratePathCosts = False
                If boolSlam = False Then
                    ' STOP mode ends the drive toward a destination that has no path.
                    boolStop = True
                    strStatusDriving = intDrivingSequenceNumber & " : Invalid Destination." & " -"
                    frmTorreRioTop.subUpdateStatusLine()
                    ftnSendCommand("play phrase 'Error - Invalid Destination'")
                End If
                Exit Function
            End If

        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnGeneratePathCosts")
        End Try
    End Function       'ftnGeneratePathCosts()

    ''' <summary>
    ''' Gives the four orthogonal neighbours of a cell the passed cost plus 1, and the four diagonal
    ''' ones plus 2. Indices of -1 or the array's upper bound are skipped, and subUpdateCell decides
    ''' whether each neighbour accepts the cost.
    ''' </summary>
    Public Sub subUpdateCellNeighbors(ByVal intX As Short, ByVal intY As Short, ByVal intNextLocationCost As UInt16)
        Try
            Dim i, j As Short
            Dim intXMax As Short = UBound(intPathArray, 1)
            Dim intYMax As Short = UBound(intPathArray, 2)
            intNextLocationCost += 1
            'update North and South neigbors
            i = intX
            For j = intY - 1 To intY + 1 Step 2
                If i <> -1 And j <> -1 And j <> intYMax Then Call subUpdateCell(i, j, intNextLocationCost)
            Next
            'update West and East neigbors
            j = intY
            For i = intX - 1 To intX + 1 Step 2
                If i <> -1 And i <> intXMax And j <> -1 Then Call subUpdateCell(i, j, intNextLocationCost)
            Next
            'update corner neigbors
            intNextLocationCost += 1
            For i = intX - 1 To intX + 1 Step 2
                For j = intY - 1 To intY + 1 Step 2
                    If i <> -1 And i <> intXMax And j <> -1 And j <> intYMax Then Call subUpdateCell(i, j, intNextLocationCost)
                Next j
            Next i
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in subUpdateCellNeighbors")
        End Try
    End Sub   'subUpdateCellNeighbors()

    ''' <summary>
    ''' Only a cell still at or below intMaxThreshold takes a cost, which is added to its base
    ''' value. Because costs are spread in rising order, the first wave to reach a cell fixes its
    ''' cost, and a higher base makes that cell dearer. The new value is flagged in boolCostIsUsed
    ''' so the search loop visits it.
    ''' </summary>
    Private Sub subUpdateCell(ByVal intCellX As Short, ByVal intCellY As Short, ByVal intNextLocationCost As UInt16)
        Try
            If intPathArray(intCellX, intCellY) <= intMaxThreshold Then
                intPathArray(intCellX, intCellY) += intNextLocationCost
                boolCostIsUsed(intPathArray(intCellX, intCellY)) = True
            End If
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in subUpdateCell")
        End Try
    End Sub  'subUpdateCell()

    ''' <summary>
    ''' Returns the cell in the 3x3 block around the given cell, itself included, with the lowest
    ''' cost of 4096 or more, starting from the given cell's own value. An uncosted cell can't be
    ''' beaten, and nothing is lower than the destination's 4097, so both return unchanged. For
    ''' example, a cell at 4150 with neighbours at 4148 and 4149 moves to 4148.
    ''' </summary>
    Public Function ftnLowestValueNeighbor(ByVal tmcCurrentLocation As typeMapCoordinate) As typeMapCoordinate
        Dim tmcLowestLocation As typeMapCoordinate
        Try
            Dim intLowestCost, intCost As UInt16
            tmcLowestLocation = tmcCurrentLocation
            intLowestCost = intPathArray(tmcLowestLocation.X, tmcLowestLocation.Y)
            Dim tmcTestLocation As typeMapCoordinate
            For tmcTestLocation.X = tmcCurrentLocation.X - 1 To tmcCurrentLocation.X + 1
                For tmcTestLocation.Y = tmcCurrentLocation.Y - 1 To tmcCurrentLocation.Y + 1
                    ' Each test coordinate passes through ftnCheckMapArrayLimits before the array
                    ' is read.
                    tmcTestLocation = ftnCheckMapArrayLimits(tmcTestLocation)
                    intCost = intPathArray(tmcTestLocation.X, tmcTestLocation.Y)
                    If intCost >= 4096 And intCost < intLowestCost Then
                        tmcLowestLocation = tmcTestLocation
                        intLowestCost = intCost
                    End If
                Next
            Next
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnLowestValueNeighbor")
        End Try
        Return tmcLowestLocation
    End Function     'ftnLowestValueNeighbor()


    ''' <summary>
    ''' Walks the cost path one turn point at a time and returns the farthest point, by
    ''' straight-line distance, that passed its clearance check. Each candidate is tested from the
    ''' unchanged start location, with the orientation pointed at it, so the forward check measures
    ''' a straight line. After the first failed forward check with XY enabled, XY is used for the
    ''' rest of the walk. The returned pose keeps the input orientation.
    ''' </summary>
    Public Function ftnFindTargetPose(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose
        Dim tbpTargetPose As typeBotPose = tbpEstimatedPose
        Try
            Dim boolClearPath As Boolean = False

            Dim strTypeOfMove As String = "Fwd"
            Dim tbpFarthestAlongPose As typeBotPose = tbpEstimatedPose
            Dim sngDistance As Single = 0
            Dim sngLongestDistance As Single
            Do
                boolClearPath = False
                sngDistance = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
                ' Runs at the top of each pass, so it records only candidates that passed the
                ' previous check. The start itself, at distance 0, stays the fallback if the first
                ' check fails.
                If sngDistance > sngLongestDistance Then
                    tbpFarthestAlongPose = tbpTargetPose
                    sngLongestDistance = sngDistance
                End If
                tbpTargetPose.Location = ftnNextLocationRequiringTurn(tbpEstimatedPose, tbpTargetPose.Location)
                tbpEstimatedPose.Orientation = ftnP1ToP2Angle(tbpEstimatedPose.Location, tbpTargetPose.Location)
                If strTypeOfMove = "Fwd" Then
                    boolClearPath = ftnClearPathFwd(tbpEstimatedPose, tbpTargetPose.Location)
                    If boolClearPath = False And boolEnableXY_Motion Then
                        strTypeOfMove = "XY"
                        boolClearPath = ftnMoveXY_ConditionsMet(tbpEstimatedPose, tbpTargetPose.Location)
                    End If
                Else
                    If boolEnableXY_Motion Then boolClearPath = ftnMoveXY_ConditionsMet(tbpEstimatedPose, tbpTargetPose.Location)
                End If
            Loop Until boolStop = True Or boolClearPath = False Or ftnMapLocationsEqual(tbpTargetPose.Location, tmcDestination)
            If boolClearPath = False Then tbpTargetPose = tbpFarthestAlongPose
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnFindTargetPose")
        End Try
        Return tbpTargetPose
    End Function     'ftnFindTargetPose()

    ''' <summary>
    ''' Follows ftnLowestValueNeighbor downhill from the given cell. It returns the first cell that
    ''' needs a turn of more than 3 from the pose, that is uncosted, or that equals tmcDestination.
    ''' A stop request also ends the walk.
    ''' </summary>
    Public Function ftnNextLocationRequiringTurn(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcNextLocation As typeMapCoordinate) As typeMapCoordinate
        Try
            Dim boolReadyToReturn As Boolean = False
            ftnNextLocationRequiringTurn = tmcNextLocation
            Do
                ftnNextLocationRequiringTurn = ftnLowestValueNeighbor(ftnNextLocationRequiringTurn)
                subDoEventsIfMainThread()
                boolReadyToReturn = boolStop Or ftnTurnGT3(tbpEstimatedPose, ftnNextLocationRequiringTurn) Or intPathArray(ftnNextLocationRequiringTurn.X, ftnNextLocationRequiringTurn.Y) < 4096
            Loop Until boolReadyToReturn Or ftnMapLocationsEqual(ftnNextLocationRequiringTurn, tmcDestination)
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnNextLocationRequiringTurn")
        End Try
    End Function     'ftnNextLocationRequiringTurn()

    ''' <summary>
    ''' Picks a move type in priority order: forward, then XY, then turn. XY is the fallback both
    ''' when nothing passes and when an exception occurs.
    ''' </summary>
    Public Function ftnTypeOfMove(ByVal tbpEstimatedPose As typeBotPose, ByVal tbpTargetPose As typeBotPose) As String
        Try
            If ftnClearPathFwd(tbpEstimatedPose, tbpTargetPose.Location) Then Return "Fwd"
            If ftnMoveXY_ConditionsMet(tbpEstimatedPose, tbpTargetPose.Location) Then Return "XY"
            If ftnTurnGT3(tbpEstimatedPose, tbpTargetPose.Location) Then Return "Turn"
            Return "XY"
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnTypeOfMove")
            Return "XY"
        End Try
    End Function     'ftnTypeOfMove()

    ''' <summary>
    ''' True only when XY motion is enabled, the turn toward the location is at most 80 either way,
    ''' the location is more than ten inches away, and ftnClearPathXY passes.
    ''' </summary>
    Public Function ftnMoveXY_ConditionsMet(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcNextLocation As typeMapCoordinate) As Boolean
        Try
            ftnMoveXY_ConditionsMet = False
            If boolEnableXY_Motion = True Then
                ' Declared Short, so the turn angle is rounded to a whole number before the
                ' comparison with 80.
                Dim sngNextTurnAngle As Short
                sngNextTurnAngle = ftnTurnAngle(tbpEstimatedPose, tmcNextLocation)
                If Math.Abs(sngNextTurnAngle) <= 80 AndAlso ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tmcNextLocation) > sngTenInches Then ftnMoveXY_ConditionsMet = ftnClearPathXY(tbpEstimatedPose, tmcNextLocation)
            End If
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnMoveXY_ConditionsMet")
        End Try
    End Function  'ftnMoveXY_ConditionsMet()

    ''' <summary>
    ''' The forward check, the turn-point walk and ftnTypeOfMove all use this to decide whether a
    ''' heading change is needed.
    ''' </summary>
    Public Function ftnTurnGT3(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcNextLocation As typeMapCoordinate) As Boolean
        ftnTurnGT3 = System.Math.Abs(ftnTurnAngle(tbpEstimatedPose, tmcNextLocation)) > 3
    End Function     'ftnTurnGT3()

    ''' <summary>
    ''' A target needing a turn of more than 3 fails at once, and one within five inches passes
    ''' without sampling. Otherwise, points along the pose's heading are checked from five inches
    ''' out in one-inch steps; a target 8 inches away is sampled at 5, 6, 7 and 8 inches. The result
    ''' is the verdict of the last sample taken.
    ''' </summary>
    Public Function ftnClearPathFwd(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcTargetLocation As typeMapCoordinate) As Boolean
        Try
            ftnClearPathFwd = True
            If ftnTurnGT3(tbpEstimatedPose, tmcTargetLocation) = True Then ftnClearPathFwd = False : Exit Function
            Dim sngDistance As Single = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tmcTargetLocation)
            Dim sngTestDistance As Single = 0
            If sngDistance > sngFiveInches Then
                sngTestDistance = sngFiveInches
                Dim tmcTestLocation As typeMapCoordinate
                Do
                    tmcTestLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngTestDistance)
                    ftnClearPathFwd = ftnSafeLocationForMove(tbpEstimatedPose, tmcTestLocation, sngTestDistance)
                    sngTestDistance += sngOneInch
                Loop Until (ftnMapLocationsEqual(tmcTestLocation, tmcTargetLocation) Or sngTestDistance > sngDistance Or boolStop = True Or ftnClearPathFwd = False)
            End If
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnClearPathFwd")
        End Try
    End Function  'ftnClearPathFwd()

    ''' <summary>
    ''' Samples ftnXY_DR points toward a pose placed at the target, from five inches out in two-inch
    ''' steps, up to 1.5 times the straight distance. A target 10 inches away allows samples at 5,
    ''' 7, 9, 11, 13 and 15 inches, unless the target cell is reached first.
    ''' </summary>
    Public Function ftnClearPathXY(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcTargetLocation As typeMapCoordinate) As Boolean
        Try
            ftnClearPathXY = True
            Dim sngDistance As Single = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tmcTargetLocation) * 1.5
            Dim sngTestDistance As Single = 0
            If sngDistance > sngFiveInches Then
                Dim tbpTempPose As typeBotPose = tbpEstimatedPose
                tbpTempPose.Location = tmcTargetLocation
                sngTestDistance = sngFiveInches
                Dim tbpTestPose As typeBotPose
                Do
                    tbpTestPose = ftnXY_DR(tbpEstimatedPose, sngTestDistance, tbpTempPose, False)
                    ftnClearPathXY = ftnSafeLocationForMove(tbpEstimatedPose, tbpTestPose.Location, sngTestDistance)
                    sngTestDistance += sngTwoInches
                Loop Until (ftnMapLocationsEqual(tbpTestPose.Location, tmcTargetLocation) Or sngTestDistance > sngDistance Or boolStop = True Or ftnClearPathXY = False)
            End If
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnClearPathXY")
        End Try
    End Function  'ftnClearPathXY()

    ''' <summary>
    ''' The allowed map value drops as the sampled point gets farther from the start. A value below
    ''' threshold - 5 is always safe. From 40 inches on, anything above threshold - 5 fails; from 10
    ''' inches on, anything above threshold - 3 fails. At any distance, threshold - 2 or more fails
    ''' only if it exceeds the start cell's value. With a threshold of 26, a value of 22 fails at 50
    ''' inches but passes at 15.
    ''' </summary>
    Public Function ftnSafeLocationForMove(ByVal tbpStartPose As typeBotPose, ByVal tmcCheckLocation As typeMapCoordinate, ByVal sngDistanceFromStart As Single) As Boolean
        Try
            ftnSafeLocationForMove = True
            Dim byteCheckLocationValue As Byte = byteNavigationMap(tmcCheckLocation.X, tmcCheckLocation.Y)
            If byteCheckLocationValue >= byteNoGoNearWallSpaceThreshold - 5 Then
                If sngDistanceFromStart >= sngfortyInches And byteCheckLocationValue > byteNoGoNearWallSpaceThreshold - 5 Then
                    ftnSafeLocationForMove = False
                ElseIf sngDistanceFromStart >= sngTenInches And byteCheckLocationValue > byteNoGoNearWallSpaceThreshold - 3 Then
                    ftnSafeLocationForMove = False
                ElseIf byteCheckLocationValue >= byteNoGoNearWallSpaceThreshold - 2 And byteCheckLocationValue > byteNavigationMap(tbpStartPose.Location.X, tbpStartPose.Location.Y) Then
                    ftnSafeLocationForMove = False
                End If
            End If
        Catch ex As Exception
            Call frmDebug.subWriteLogs(Drawing.Color.Green, " EXCEPTION in ftnSafeLocationForMove")
        End Try
    End Function  'ftnSafeLocationForMove()

End Module
End Namespace
