Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace TorreRio
''' <summary>
''' Particle filter in which every particle carries its own pose, scan error and full occupancy map.
''' The arrays here are declared with intParticles as the upper bound, so they hold intParticles + 1
''' slots, but every loop uses only 0 to intParticles - 1.
''' </summary>
Public Module modLocalizeRBPF

    Dim tbpParticleStartPose(intParticles) As typeBotPose           'Estimated Pose of each particle at the start of movement
    Dim tbpParticleProposalPose(intParticles) As typeBotPose              'Proposed Pose for each particle after movement
    ''' <summary>
    ''' This is shared by all particles and cleared before each particle's scan, so a cell changes
    ''' at most once per scan for that particle.
    ''' </summary>
    Dim boolCellUpdated(,) As Boolean = New Boolean(intMapWidth, intMapHeight) {}   'Flag to ensure that cell is updated only once
    ''' <summary>
    ''' Each new error is weighted one quarter: an old average of 8 and a new error of 4 give (8*3 +
    ''' 4) / 4 = 7.
    ''' </summary>
    Dim sngPoseErrorAvg(intParticles) As Single         'Roling average of the error between the scan and the map  
    Dim colorGrey As Color = ColorTranslator.FromOle(RGB(223, 223, 223))

    ''' <summary>
    ''' Resets every particle to the given pose and map. Particle 0 is built first and then copied
    ''' to the others, so this order must hold. Does nothing when boolSlam is False.
    ''' </summary>
    Sub subInitParticles(ByVal tbpEstimatedPose As typeBotPose)
        Dim intParticleNumber As Integer                        'Particle loop variable

        Try
            If boolSlam = False Then Exit Sub
            If boolDebugRBPF Then frmDebug.subWriteLogs("//  subInitParticles  //")

            If (boolBeamsSetToMax = True Or boolUrgLaserOn = False) And
                boolURGConnected Then subWait_ms(200)                                   'Give the laser a chance to drive the motors

            ftnBotStop(tbpEstimatedPose, intPowerStopped)                           'Stop the bot
            frmSlam.updnMapSelect.Maximum = 31
            frmSlam.updnMapSelect.Refresh()
            ' ReDim discards all particle maps. Only particle 0 is refilled from the current map
            ' picture below.
            ReDim boolOccupiedCell(intParticles, intMapWidth, intMapHeight)     'Flase means occupency is undefined, True means definately occupied
            ReDim boolCellUpdated(intMapWidth, intMapHeight)                        'Flase means the cell has not been updated yet
            ReDim tbpParticleStartPose(intParticles)
            ReDim sngPoseError(intParticles)                            'Best Match Error 
            ReDim sngPoseErrorAvg(intParticles)                             'Rolling Average Error
            ReDim tbpParticleProposalPose(intParticles)
            ReDim tbpParticlePose(intParticles)

            ' Particle 0's odds array must be filled before it is drawn back and before its wall
            ' distance array is built, since both read it.
            subConvertMapToArrays(0)                                'Convert the current map to arrays
            subConvertOccupencyOddsToMap(0)                         'Ensure all maps that we load are valid SLAM maps
            subGenerateDistanceFromWallSquaredArray(0)                  'Create the distance from wall array for the first particle

            tbpParticlePose(0) = tbpEstimatedPose                   'Add the original position and orientation to the first particle
            tbpParticleStartPose(0) = tbpEstimatedPose
            tbpParticleProposalPose(0) = tbpEstimatedPose
            ' This sits just under sngLowError, because subConvertScanToMapOccupencyOdds only
            ' writes a scan into a map when the error is below sngLowError.
            sngPoseError(0) = sngLowError * 0.9
            sngPoseErrorAvg(0) = sngLowError * 0.9

            ' subCopyParticle copies particle 0's map, flags and distance array, so it must run
            ' after the three calls above.
            For intParticleNumber = 1 To intParticles - 1
                subCopyParticle(0, intParticleNumber)                       'set all particles to follow the original pose
            Next
            ' subGenerateProposal logs intBestParticle, so it must be a valid index before that
            ' call.
            intBestParticle = 0

            subGenerateProposal()

            ' Start poses are reset to the noisy proposals, so the next movement is measured from
            ' each particle's own pose.
            For intParticleNumber = 0 To intParticles - 1       'Initialize all particles
                tbpParticlePose(intParticleNumber) = tbpParticleProposalPose(intParticleNumber)
                tbpParticleStartPose(intParticleNumber) = tbpParticleProposalPose(intParticleNumber)
                ReDim boolCellUpdated(intMapWidth, intMapHeight)                        'Flase means the cell has not been updated yet

                'Best Match Scan
                subConvertScanToMapOccupencyOdds(intParticleNumber)

            Next

            ' Iterate three times on the same map to build it up
            ftnLocalizeRBPF_Top(tbpEstimatedPose, True, 0)
            ftnLocalizeRBPF_Top(tbpEstimatedPose, True, 0)
            ftnLocalizeRBPF_Top(tbpEstimatedPose, True, 0)
            tmiMoveInfo.timeMoveCommandSent = Now
            For dblLoopCounter As Double = 1 To 50000
                subRecalculateVariables()
            Next
            ' The cap shrinks as the timed loop takes longer. An elapsed time of 0.5 s gives 0.1 /
            ' 0.5 * 20 = 4. An elapsed time of zero gives an infinite cap, so the current value is
            ' kept.
            sngBotAngularVelocity = Math.Min(0.1 / ftnElapsedTimeS() * 20, sngBotAngularVelocity)
            sngBotLinearVelocityPlanned = Math.Min(0.1 / ftnElapsedTimeS() * 12, sngBotLinearVelocityPlanned)
            sngBotAngularAcceleration = 40
            sngBotLinearAcceleration = 40
            subRecalculateVariables()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subInitParticles :  " & ex.ToString)
            frmDebug.subWriteLogs("     intParticleNumber = " & intParticleNumber)
            frmDebug.subWriteLogs("     tbpParticlePose(intParticleNumber).Location = " & tbpParticlePose(intParticleNumber).Location.X & ", " & tbpParticlePose(intParticleNumber).Location.Y)
        End Try

    End Sub

    ''' <summary>
    ''' Moves, scan-matches and scores all particles, then draws the best particle's map. If an
    ''' exception occurs before the best pose is read, the returned pose is the default typeBotPose.
    ''' </summary>
    Function ftnLocalizeRBPF_Top(ByVal tbpEstimatedPose As typeBotPose,
                  ByRef boolGoodLocalization As Boolean, ByRef sngError As Single) As typeBotPose
        Dim tbpMostLikelyPose As typeBotPose                        'The most likey pose
        Try
            boolLocalizationInProgress = True
            If boolDebugRBPF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ============= ftnLocalizeRBPF_Top:  START ===============================")
            subGenerateProposal()
            subLocalizeParticles()


            intBestParticle = ftnBestParticle()                     'Find the best scan match pose
            subConvertOccupencyOddsToMap(intBestParticle)

            tbpMostLikelyPose = tbpParticlePose(intBestParticle)
            sngError = sngPoseError(intBestParticle)

            ' boolGoodLocalization and sngError are returned ByRef, and both come from the best
            ' particle only.
            boolGoodLocalization = (sngError < sngUnacceptableError)
            ' While moving, wall distances are patched cell by cell in subUpdateCellOccupencyFull.
            ' Full rebuilds and pruning happen only when the bot has stopped.
            If tmiMoveInfo.boolBotIsMoving = False Then
                subInitializeDistanceFromWallSquaredArray()
                For intParticleNumber = 0 To intParticles - 1
                    subGenerateDistanceFromWallSquaredArray(intParticleNumber)
                Next

                ' Pruning runs after the rebuild, so copied particles take fresh distance arrays
                ' with them.
                subPruneBadMaps()
                If boolDrivingToDestination Then subGeneratePathMatrix()
            End If
            If boolDebugRBPF Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeRBPF_Top:  tmiMoveInfo.boolBotIsMoving " & tmiMoveInfo.boolBotIsMoving)

                For intParticleNumber = 0 To intParticles - 1
                    frmDebug.subWriteShortPose("ftnLocalizeRBPF_Top: " & intParticleNumber & ": " & FormatNumber(sngPoseError(intParticleNumber), 2) & " / " & FormatNumber(sngPoseErrorAvg(intParticleNumber), 2) & ":  tbpParticlePose ", tbpParticlePose(intParticleNumber))
                Next

                frmDebug.WritePose(ftnElapsedTimeS() & " ftnLocalizeRBPF_Top:   Best tbpParticleProposalPose " & intBestParticle & ": " & tmiMoveInfo.boolBotIsMoving & " - " & sngPoseError(intBestParticle).ToString & " /  " & sngPoseErrorAvg(intBestParticle).ToString, tbpParticleProposalPose(intBestParticle))
                frmDebug.WritePose(ftnElapsedTimeS() & " ftnLocalizeRBPF_Top:   Best tbpParticlePose " & intBestParticle & ": " & tmiMoveInfo.boolBotIsMoving & " - " & sngPoseError(intBestParticle).ToString & " /  " & sngPoseErrorAvg(intBestParticle).ToString, tbpParticlePose(intBestParticle))
            End If

            boolLocalizationInProgress = False
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnLocalizeRBPF_Top :  " & ex.ToString)
            ' The in-progress flag is cleared on the error path too, so callers are not left
            ' waiting.
            boolLocalizationInProgress = False
        End Try

        ftnLocalizeRBPF_Top = tbpMostLikelyPose

    End Function

    ''' <summary>
    ''' Copies indices 0 to intParticles - 1 and leaves the extra top slot untouched.
    ''' </summary>
    Sub subUpdateStartPose()
        ' New particles start from the end of the last movement command
        Array.Copy(tbpParticlePose, tbpParticleStartPose, intParticles)
    End Sub

    ''' <summary>
    ''' One motion delta is measured from odometry against the move's starting pose. That same delta
    ''' is then applied to each particle's own start pose.
    ''' </summary>
    Sub subGenerateProposal()

        Dim tmiMoveInfoLocal As typeMoveInfo                                  'Info about the last move
        Dim tbpPseudoPoseFromStart As typeBotPose       'Intermediate pose
        Dim sngDistanceFollowed As Single
        Dim sngTurnOrientation As Single
        tmiMoveInfoLocal = ftnGetMoveInfo()

        'Derive a pseudo pose from the dead reckoning and permance chracteristics of the robot
        tbpPseudoPoseFromStart = ftnLocalizeUsingDeadReckoning(tmiMoveInfoLocal.tbpStartingPose, 0, True)
        'Derive a pseudo pose from the odometry relative to the dead reckoning pose
        tbpPseudoPoseFromStart = ftnLocalizeUsingOdometry(tbpPseudoPoseFromStart)

        Select Case tmiMoveInfoLocal.tomTypeOfMove

            Case modPublicDeclarations.TypeOfMove.TURN
                sngTurnOrientation = tbpPseudoPoseFromStart.Orientation - tmiMoveInfoLocal.tbpStartingPose.Orientation
                ' Assigning to an Integer rounds the turn to whole degrees.
                Dim sngTurnAngle As Integer = ftnConvertTo180(sngTurnOrientation)
                ' Uncertainty grows by one per 15 degrees turned: a 90 degree turn adds 6, and 100
                ' degrees gives 6.67, which rounds to 7.
                Dim intOrientationUncertainty As Integer = Math.Abs(sngTurnAngle) / 15
                For intParticleNumber As Integer = 0 To intParticles - 1
                    tbpParticleProposalPose(intParticleNumber) = ftnTurnDR(tbpParticleStartPose(intParticleNumber), sngTurnAngle, True)
                    tbpParticleProposalPose(intParticleNumber).OrientationUncertainty += intOrientationUncertainty
                Next
            Case modPublicDeclarations.TypeOfMove.FWD
                sngDistanceFollowed = ftnDistanceBetweenLocations(tmiMoveInfoLocal.tbpStartingPose.Location, tbpPseudoPoseFromStart.Location)
                ' A target more than 90 degrees off the heading means the bot backed up, so the
                ' distance is made negative.
                If Math.Abs(ftnTurnAngle(tmiMoveInfoLocal.tbpStartingPose, tmiMoveInfoLocal.tbpTargetPose.Location)) > 90 Then sngDistanceFollowed = -sngDistanceFollowed
                For intParticleNumber As Integer = 0 To intParticles - 1
                    tbpParticleProposalPose(intParticleNumber) = ftnFwdDR(tbpParticleStartPose(intParticleNumber), sngDistanceFollowed, True)
                    ' Each axis gains one unit of uncertainty per 15 units driven: 150 units adds
                    ' 10.
                    tbpParticleProposalPose(intParticleNumber).LocationUncertainty.X += Math.Abs(sngDistanceFollowed) / 15
                    tbpParticleProposalPose(intParticleNumber).LocationUncertainty.Y += Math.Abs(sngDistanceFollowed) / 15
                Next

            Case modPublicDeclarations.TypeOfMove.CURVE
                ' The curve end point is placed at the start-to-target distance and bearing from
                ' each particle's own start pose, then clamped inside the map.
                Dim sngCurveRadius As Single = ftnDistanceBetweenLocations(tmiMoveInfoLocal.tbpStartingPose.Location, tmiMoveInfoLocal.tbpTargetPose.Location)
                Dim sngCurveAngle As Single = ftnTurnAngle(tmiMoveInfoLocal.tbpStartingPose, tmiMoveInfoLocal.tbpTargetPose.Location)
                sngDistanceFollowed = ftnDistanceTravelled(tmiMoveInfoLocal.tbpStartingPose, tmiMoveInfoLocal.tbpTargetPose, ftnElapsedTimeS(), tmiMoveInfoLocal.tomTypeOfMove, tmiMoveInfoLocal.boolCourseCorrection)
                sngTurnOrientation = tbpPseudoPoseFromStart.Orientation - tmiMoveInfoLocal.tbpStartingPose.Orientation
                Dim sngTurnAngle As Integer = ftnConvertTo180(sngTurnOrientation)
                Dim intOrientationUncertainty As Integer = Math.Abs(sngTurnAngle) / 15
                Dim tbpPseudoPose As typeBotPose
                For intParticleNumber As Integer = 0 To intParticles - 1
                    tbpPseudoPose = tbpParticleStartPose(intParticleNumber)
                    ' The direction comes from each particle's own start pose. 0.017453 converts
                    ' degrees to radians.
                    Dim sngOrientationRad As Single = ftnConvertTo180(tbpPseudoPose.Orientation + sngCurveAngle) * 0.017453
                    tbpPseudoPose.Location.X += Math.Round(sngCurveRadius * Math.Cos(sngOrientationRad))
                    tbpPseudoPose.Location.Y += Math.Round(sngCurveRadius * -Math.Sin(sngOrientationRad))
                    tbpPseudoPose.Location.Y = Math.Max(Math.Min(tbpPseudoPose.Location.Y, intMapHeight - 1), 0)
                    tbpPseudoPose.Location.X = Math.Max(Math.Min(tbpPseudoPose.Location.X, intMapWidth - 1), 0)
                    tbpParticleProposalPose(intParticleNumber) = ftnCurve_DR(tbpParticleStartPose(intParticleNumber), sngDistanceFollowed, tbpPseudoPose, True)
                    tbpParticleProposalPose(intParticleNumber).OrientationUncertainty += intOrientationUncertainty
                    tbpParticleProposalPose(intParticleNumber).LocationUncertainty.X += Math.Abs(sngDistanceFollowed) / 15
                    tbpParticleProposalPose(intParticleNumber).LocationUncertainty.Y += Math.Abs(sngDistanceFollowed) / 15

                Next


            ' No movement is expected here, so the current poses are reused. Noise is still added
            ' below if the bot is stopped.
            Case Else
                If boolDebugRBPF Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGenerateProposal:  Unexpected type of Move " & tmiMoveInfo.tomTypeOfMove.ToString) : End If
                'Reproduce all particles, since no movement is expected
                For intParticleNumber = 0 To intParticles - 1
                    tbpParticleProposalPose(intParticleNumber) = tbpParticlePose(intParticleNumber)

                Next
        End Select
        ' Noise is only added when the bot is stopped, so a moving bot keeps the pure motion
        ' proposals.
        subAddPropsalNoiseAll()

        If boolDebugRBPF Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGenerateProposal:  END =============================== " & tmiMoveInfo.tomTypeOfMove.ToString)
            frmDebug.WritePose(ftnElapsedTimeS() & " subGenerateProposal:   tmiMoveInfoLocal.tbpStartingPose ", tmiMoveInfoLocal.tbpStartingPose)
            frmDebug.WritePose(ftnElapsedTimeS() & "  subGenerateProposal:        Pose Derived From Odometry ", tbpPseudoPoseFromStart)
            frmDebug.WritePose(ftnElapsedTimeS() & " subGenerateProposal:       BEST tbpParticleProposalPose ", tbpParticleProposalPose(intBestParticle))
        End If
    End Sub

    ''' <summary>
    ''' Adds noise of up to plus or minus 3 to X, Y and orientation. Positions are clamped to the
    ''' map, and orientation is wrapped into 0 to 360.
    ''' </summary>
    Sub subAddPropsalNoiseAll()
        If tmiMoveInfo.boolBotIsMoving = False Then
            Dim sngOrientation As Single
            Randomize()
            For intParticleNumber As Integer = 0 To intParticles - 1
                tbpParticleProposalPose(intParticleNumber).Location.X += ftnGenerateGaussian()
                tbpParticleProposalPose(intParticleNumber).Location.Y += ftnGenerateGaussian()
                tbpParticleProposalPose(intParticleNumber).Location.Y = Math.Max(Math.Min(tbpParticleProposalPose(intParticleNumber).Location.Y, intMapHeight - 1), 0)
                tbpParticleProposalPose(intParticleNumber).Location.X = Math.Max(Math.Min(tbpParticleProposalPose(intParticleNumber).Location.X, intMapWidth - 1), 0)
                sngOrientation = tbpParticleProposalPose(intParticleNumber).Orientation + ftnGenerateGaussian()
                tbpParticleProposalPose(intParticleNumber).Orientation = ftnConvertTo360(sngOrientation)
            Next
        End If
    End Sub

    ' Monte Carlo Localization - Provides the estimated robot pose in a series of arrays
    Sub subLocalizeParticles()


        ' ============================================================
        '             subMonteCarloScanCalculation: Step 1
        '                Generate Scan Match Pose(s)
        ' ============================================================

        If ftnNonFlatWall() Then
            'Process the most likely pose
            For intParticleNumber As Integer = 0 To intParticles - 1
                ' The shared update flags must be clear for each particle, or its scan would skip
                ' cells touched by the previous particle.
                ReDim boolCellUpdated(intMapWidth, intMapHeight)                        'Flase means the cell has not been updated yet

                ' ftnPoseFrom2DScan returns the match error ByRef into sngPoseError.
                tbpParticlePose(intParticleNumber) = ftnPoseFrom2DScan(tbpParticleProposalPose(intParticleNumber), intParticleNumber, sngPoseError(intParticleNumber))
                ' A poor match is discarded, and the particle keeps its motion proposal.
                If sngPoseError(intParticleNumber) > sngOkError Then
                    tbpParticlePose(intParticleNumber) = tbpParticleProposalPose(intParticleNumber)
                End If
                sngPoseErrorAvg(intParticleNumber) = (sngPoseErrorAvg(intParticleNumber) * 3 + sngPoseError(intParticleNumber)) / 4
                ' Uncertainty is capped at 20 so repeated moves cannot widen the search without
                ' limit.
                tbpParticlePose(intParticleNumber).OrientationUncertainty = Math.Min(tbpParticlePose(intParticleNumber).OrientationUncertainty, 20)
                tbpParticlePose(intParticleNumber).LocationUncertainty.X = Math.Min(tbpParticlePose(intParticleNumber).LocationUncertainty.X, 20)
                tbpParticlePose(intParticleNumber).LocationUncertainty.Y = Math.Min(tbpParticlePose(intParticleNumber).LocationUncertainty.Y, 20)

                'Best Match Scan
                subConvertScanToMapOccupencyOdds(intParticleNumber)

            Next

        Else
            ' Without a usable wall, scan matching is skipped and no map is updated this cycle.
            If boolDebugRBPF Then frmDebug.subWriteLogs("***********************  subLocalizeParticles :  ftnNonFlatWall ")
            subSetPoseEqProposal()

        End If
        If boolDebugRBPF Then frmDebug.subWriteShortPose(ftnElapsedTimeS() & " subLocalizeParticles: " & intBestParticle & ": :  tbpParticlePose ", tbpParticlePose(intBestParticle))

    End Sub

    ''' <summary>
    ''' Poses take the proposals unmatched, and no particle may report an error better than
    ''' sngOkError for them.
    ''' </summary>
    Sub subSetPoseEqProposal()
        Array.Copy(tbpParticleProposalPose, tbpParticlePose, intParticles)
        For intParticleNumber As Integer = 0 To intParticles - 1
            sngPoseError(intParticleNumber) = Math.Max(sngPoseError(intParticleNumber), sngOkError)
        Next

    End Sub

    ''' <summary>
    ''' Traces each scan ray through this particle's map, clearing cells along the ray and marking
    ''' the end cell as a wall. A scan is only written when both the latest and average errors are
    ''' good, so poorly matched particles never alter their maps.
    ''' </summary>
    Sub subConvertScanToMapOccupencyOdds(ByRef intParticleNumber As Integer)       ' Generate simulated full length rays based
        Dim tbpPose As typeBotPose
        Dim floatOrientation As Single                                          'Orientation of the bot
        Dim intVectorStartX As Integer                                          'Robot's X position
        Dim intVectorStartY As Integer                                          'Robot's Y position
        Dim sngScanLength As Single                                             'Scan Length from input data
        Dim intSimulatedRayX As Integer                                         'X map position of end of scan
        Dim intSimulatedRayY As Integer                                         'Y map position of end of scan
        Dim intStep As Integer                                                  'Index for inner loop from 1 to 3
        Dim intIncrementalRayX As Integer
        Dim intIncrementalRayY As Integer
        Dim sngAdjustedAngle As Single
        Dim intScanIndex As Integer                                             'Index that points to the requested scan angle
        If boolDebugRBPF Then
             frmDebug.subWriteLogs(" subConvertScanToMapOccupencyOdds:  " & intParticleNumber & ": sngPoseErrorAvg, sngPoseError  " & sngPoseErrorAvg(intParticleNumber) & ",  " & sngPoseError(intParticleNumber)) : End If
        If sngPoseError(intParticleNumber) < sngLowError And sngPoseErrorAvg(intParticleNumber) < sngOkError Then
            tbpPose = tbpParticlePose(intParticleNumber)
            floatOrientation = tbpPose.Orientation * 0.017453           'This is the track angle
            Dim sngCosOrientation As Single = Math.Cos(floatOrientation)
            Dim sngSinOrientation As Single = Math.Sin(floatOrientation)
            intVectorStartX = tbpPose.Location.X + Math.Round(tmcScanVectorOffset.X * sngCosOrientation - tmcScanVectorOffset.Y * sngSinOrientation)
            ' The sensor offset is rotated by the pose. Y is subtracted because map rows grow
            ' downward, which is also why the rays use -Sin.
            intVectorStartY = tbpPose.Location.Y - Math.Round(tmcScanVectorOffset.Y * sngCosOrientation + tmcScanVectorOffset.X * sngSinOrientation)

            For intScanIndex = 0 To 639
                sngScanLength = trvScanVectors(intScanIndex).sngRange
                ' Readings within the bot radius are treated as hitting the bot itself.
                If sngScanLength > sngBotRadius Then      'Ignore scans that fall inside the bot radius
                    Dim boolShortened As Boolean = False
                    ' For Kinect, the scan length may need to be reduced
                    If boolKinectConnected Then                         'Only for the Kinect, to speed localization when using the laser
                        ' The Kinect uses the longest of four neighbouring readings. With the
                        ' index then stepping by four, the highest index read is 636 + 3 = 639.
                        For intStep = 1 To 3
                            If trvScanVectors(intScanIndex + intStep).sngRange > sngScanLength Then sngScanLength = trvScanVectors(intScanIndex + intStep).sngRange : trvScanVectors(intScanIndex).sngRange = sngScanLength
                        Next
                    End If
                    sngAdjustedAngle = (trvScanVectors(intScanIndex).sngAngle + tbpPose.Orientation) * 0.017453
                    intSimulatedRayX = intVectorStartX + Math.Round(sngScanLength * Math.Cos(sngAdjustedAngle))
                    intSimulatedRayY = intVectorStartY + Math.Round(sngScanLength * -Math.Sin(sngAdjustedAngle))
                    ' The ray is shortened one unit at a time until its end lies strictly inside
                    ' the map border, but never below the bot radius. A shortened ray is not
                    ' marked as a wall because its real hit lies outside the map.
                    While (intSimulatedRayY <= 0 Or intSimulatedRayY >= intMapHeight - 1 Or intSimulatedRayX <= 0 Or intSimulatedRayX >= intMapWidth - 1) And sngScanLength > sngBotRadius
                        boolShortened = True
                        sngScanLength -= 1
                        intSimulatedRayX = intVectorStartX + Math.Round(sngScanLength * Math.Cos(sngAdjustedAngle))
                        intSimulatedRayY = intVectorStartY + Math.Round(sngScanLength * -Math.Sin(sngAdjustedAngle))
                    End While

                    ' The walk below steps along Bresenham's line. Err, dx, dy, sx and sy are not
                    ' set in this routine, so they must already describe this ray when the loop
                    ' starts.
                    Dim typeRayEnd = ftnFirstPointOnLine(intVectorStartX, intVectorStartY, intSimulatedRayX, intSimulatedRayY)
                    intIncrementalRayX = typeRayEnd.X
                    intIncrementalRayY = typeRayEnd.Y
                    ' The end cell itself is not cleared. The walk stops early at the first cell
                    ' already flagged occupied, after degrading that cell once.
                    While intIncrementalRayX <> intSimulatedRayX Or intIncrementalRayY <> intSimulatedRayY
                        If boolOccupiedCell(intParticleNumber, intIncrementalRayX, intIncrementalRayY) Then
                            subUpdateCellOccupencyEmpty(intParticleNumber, intIncrementalRayX, intIncrementalRayY)
                            Exit While
                        Else
                            subUpdateCellOccupencyEmpty(intParticleNumber, intIncrementalRayX, intIncrementalRayY)
                        End If
                        e2 = 2 * Err
                        If e2 > -dy Then
                            Err -= dy
                            intIncrementalRayX += sx
                        End If
                        If e2 < dx Then
                            Err += dx
                            intIncrementalRayY += sy
                        End If
                    End While

                    ' When the walk stopped early, this is the occupied cell that was hit, and the
                    ' call does nothing while the cell stays occupied.
                    If Not boolShortened Then
                        subUpdateCellOccupencyFull(intParticleNumber, intIncrementalRayX, intIncrementalRayY)
                    End If
                End If
                If boolKinectConnected Then intScanIndex = intScanIndex + 3
            Next

        End If
    End Sub
    ''' <summary>
    ''' On the odds scale, 16 means unknown, below 16 means vacant and above 16 means occupied. An
    ''' unknown cell drops straight to 1. Other cells halve with a floor of 1, so a wall at 255
    ''' needs four passes (127, 63, 31, 15) to lose its occupied flag.
    ''' </summary>
    Sub subUpdateCellOccupencyEmpty(ByRef intParticleNumber As Integer, ByRef intLocX As Integer, ByRef intLocY As Integer)
        If Not boolCellUpdated(intLocX, intLocY) Then       'Skip if the cell has already been updated
            boolCellUpdated(intLocX, intLocY) = True        'Mark that the cell is has been updated
            If byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 16 Then        'Cell is not already determined to be occupied
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 1        'Degrade the cell's occupancy
            Else
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = Math.Max(byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) \ 2, 1)        'Degrade the cell's occupancy
                boolOccupiedCell(intParticleNumber, intLocX, intLocY) = byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) > 16    'Empty the occupancy flag
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only cells not yet flagged occupied are raised. Unknown jumps to 255, and other values
    ''' double: a vacant 4 needs three hits (8, 16, then 255) to become a wall.
    ''' </summary>
    Sub subUpdateCellOccupencyFull(ByRef intParticleNumber As Integer, ByRef intLocX As Integer, ByRef intLocY As Integer)
        If Not boolOccupiedCell(intParticleNumber, intLocX, intLocY) Then

            boolCellUpdated(intLocX, intLocY) = True        'Mark that the cell is has been updated
            
            If byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 16 Then        'Cell is not determined to be occupied yet

                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 255        'Mark the cell as occupied
            Else
                ' Byte times an Integer literal is an Integer, so 200 * 2 = 400 is capped to 255
                ' without overflowing the Byte.
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = Math.Min(byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) * 2, 255)
            End If
            boolOccupiedCell(intParticleNumber, intLocX, intLocY) = (byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) > 16)    'Set the occupancy flag
            If byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) > 16 Then
                boolOccupiedCell(intParticleNumber, intLocX, intLocY) = True    'Cell is occupied
                'Update the distance from walls array
                If tmiMoveInfo.boolBotIsMoving Then
                    Dim intFromX As Integer = Math.Max(intLocX - sngOneSigma, 0)
                    Dim intFromY As Integer = Math.Max(intLocY - sngOneSigma, 0)
                    Dim intToX As Integer = Math.Min(intLocX + sngOneSigma, intMapWidth - 1)
                    Dim intToY As Integer = Math.Min(intLocY + sngOneSigma, intMapHeight - 1)
                    For intNewX = intFromX To intToX
                        Dim intDistanceX = Math.Abs(intNewX - intLocX)
                        For intNewY = intFromY To intToY
                            intDistanceFromWallSquaredArray(intParticleNumber, intNewX, intNewY) = Math.Min(intDistanceFromWallSquaredArray(intParticleNumber, intNewX, intNewY), intSquareDistanceArray(intDistanceX, Math.Abs(intNewY - intLocY)))
                        Next
                    Next
                End If
            End If
        End If
    End Sub

    ' Convert an array of occupacy odds values into a map
    Sub subConvertOccupencyOddsToMap(ByRef intParticleNumber As Integer)
        ' Writes one particle's odds into the map bitmap as grey, white or black pixels. Positions
        ' assume four bytes per pixel and rows exactly intMapWidth * 4 bytes long.
        Dim bmdMapData As BitmapData = ftnLockMap()                  'Lock the image
        Dim ptrMapPointer As IntPtr = bmdMapData.Scan0               'Point to the locked map
        ' Stride is negative for bottom-up bitmaps, so its absolute value gives the byte length.
        Dim intMapSize As Integer = Math.Abs(bmdMapData.Stride) * intMapHeight        'The length of the map
        Dim bytMapBytes(intMapSize - 1) As Byte                                       'Byte array to hold the map bytes
        Marshal.Copy(ptrMapPointer, bytMapBytes, 0, intMapSize)                       'Pass the map pointer and the array that is to receive the bytes

        Dim intPositionX As Integer
        Dim intPositionY As Integer
        Dim intMapPosition As Integer
        Dim bytOccupencyOdds As Byte
        For intPositionX = 0 To intMapWidth - 1
            For intPositionY = 0 To intMapHeight - 1
                intMapPosition = intMapWidth * 4 * intPositionY + intPositionX * 4      'Define the position of the cell in the map - 4 bytes per cell
                bytOccupencyOdds = byteParticleMapOccupencyOdds(intParticleNumber, intPositionX, intPositionY)                 'Grab the probability from the log odds array
                ' Exactly 16 is unknown and is drawn grey.
                If bytOccupencyOdds = 16 Then                              'If the cell occupency falls in the unknown range

                    'We want to see the walls that are mapped, not the bot's probable positions with a gray cloud.
                    bytMapBytes(intMapPosition) = colorGrey.B                           'colorGrey  Color of this cell - blue element
                    bytMapBytes(intMapPosition + 1) = colorGrey.G                       'color of this cell - green element
                    bytMapBytes(intMapPosition + 2) = colorGrey.R                       'Color of this cell - red element
                    bytMapBytes(intMapPosition + 3) = colorGrey.A                       'Transparency of this cell - alpha element
                ElseIf bytOccupencyOdds < 16 Then                               'If the cell occupency falls in the vacant range
                    bytMapBytes(intMapPosition) = Color.White.B                         'Color of this cell - blue element
                    bytMapBytes(intMapPosition + 1) = Color.White.G                     'color of this cell - green element
                    bytMapBytes(intMapPosition + 2) = Color.White.R                     'Color of this cell - red element
                    bytMapBytes(intMapPosition + 3) = Color.White.A                     'Transparency of this cell - alpha element
                Else                                                                    'If the cell occupency falls in the occupied range
                    bytMapBytes(intMapPosition) = Color.Black.B                         'Color of this cell - blue element
                    bytMapBytes(intMapPosition + 1) = Color.Black.G                     'color of this cell - green element
                    bytMapBytes(intMapPosition + 2) = Color.Black.R                     'Color of this cell - red element
                    bytMapBytes(intMapPosition + 3) = Color.Black.A                     'Transparency of this cell - alpha element
                End If
            Next
        Next

        ' The bytes must be copied back and the bitmap unlocked before the picture is cloned, or
        ' the display would show the old map (under Mono a bitmap cloned while locked can even
        ' lose the bytes written).
        Marshal.Copy(bytMapBytes, 0, ptrMapPointer, intMapSize)     'Copy the changed byte array back to the locked pointer position array
        subUnLockMap(bmdMapData)                                    'Unlock the bitmap (fromnow on, we read/write memory direct to the bitmap, so don't unlock it until we are through
        frmTorreRioTop.myMap.Image = bmpMap.Clone         'Refresh the image
        frmTorreRioTop.myMap.Refresh()
    End Sub

    ''' <summary>
    ''' The sum of 12 uniform values minus 6 has a mean of 0 and a variance of 12 * 1/12 = 1. The
    ''' result is clamped to plus or minus 3.
    ''' </summary>
    Function ftnGenerateGaussian() As Single
        ftnGenerateGaussian = 0
        Dim intLoopCtr As Integer
        For intLoopCtr = 1 To 12
            ftnGenerateGaussian += Rnd()
        Next
        ftnGenerateGaussian -= 6
        If ftnGenerateGaussian > 3 Then ftnGenerateGaussian = 3
        If ftnGenerateGaussian < -3 Then ftnGenerateGaussian = -3
    End Function

    ''' <summary>
    ''' Runs only when the best particle's average error is acceptable. The worst particle is
    ''' replaced only when the best is under 0.6 of it: with a worst of 10, the best must be below
    ''' 6.
    ''' </summary>
    Sub subPruneBadMaps()
        Dim intWorstParticle As Integer
        If sngPoseErrorAvg(intBestParticle) < sngUnacceptableError Then
            intWorstParticle = ftnWorstParticle()
            If sngPoseErrorAvg(intBestParticle) < sngPoseErrorAvg(intWorstParticle) * 0.6 Then
                subCopyParticle(intBestParticle, intWorstParticle)
                If boolDebugRBPF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ======================  subPruneBadMaps:   " & intWorstParticle & " Replaced by " & intBestParticle)
            End If
            
            ' Any particle whose average error exceeds sngOneSigmaSquared is also overwritten by
            ' the best.
            For intParticleNumber As Integer = 0 To intParticles - 1
                If sngPoseErrorAvg(intParticleNumber) > sngOneSigmaSquared Then
                    subCopyParticle(intBestParticle, intParticleNumber)
                    If boolDebugRBPF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ======================  subPruneBadMaps:   " & intWorstParticle & " Replaced by " & intBestParticle)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies the pose, the errors and the whole map, flag and distance arrays, so each copy costs
    ''' width times height cells.
    ''' </summary>
    Sub subCopyParticle(ByRef intSourceParticle As Integer, ByRef intDestinationParticle As Integer)
        If boolDebugRBPF Then frmDebug.subWriteLogs(" =====================================  subCopyParticle: ==================== " & intSourceParticle & " to " & intDestinationParticle)
        sngPoseError(intDestinationParticle) = sngPoseError(intSourceParticle)    'Use the current estimated pose 
        sngPoseErrorAvg(intDestinationParticle) = sngPoseErrorAvg(intSourceParticle)    'Use the current estimated pose 
        tbpParticlePose(intDestinationParticle) = tbpParticlePose(intSourceParticle)    'Use the current estimated pose 
        tbpParticleStartPose(intDestinationParticle) = tbpParticleStartPose(intSourceParticle)    'Use the current estimated pose 
        tbpParticleProposalPose(intDestinationParticle) = tbpParticleProposalPose(intSourceParticle)

        For intMapPositionX As Integer = 0 To intMapWidth - 1
            For intMapPositionY As Integer = 0 To intMapHeight - 1                              'Loop through the particle's map array
                intDistanceFromWallSquaredArray(intDestinationParticle, intMapPositionX, intMapPositionY) = intDistanceFromWallSquaredArray(intSourceParticle, intMapPositionX, intMapPositionY)
                byteParticleMapOccupencyOdds(intDestinationParticle, intMapPositionX, intMapPositionY) = byteParticleMapOccupencyOdds(intSourceParticle, intMapPositionX, intMapPositionY)
                boolOccupiedCell(intDestinationParticle, intMapPositionX, intMapPositionY) = boolOccupiedCell(intSourceParticle, intMapPositionX, intMapPositionY)

            Next
        Next

    End Sub
    ''' <summary>
    ''' Starts at particle 0, which is kept as the fallback even if it fails the wall test. A strict
    ''' less-than keeps the lower index on ties. Only poses at least the bot radius from a wall can
    ''' win.
    ''' </summary>
    Function ftnBestParticle() As Integer
        For intParticleNumber As Integer = 0 To intParticles - 1
            If sngPoseErrorAvg(intParticleNumber) < sngPoseErrorAvg(ftnBestParticle) And
                intDistanceFromWallSquaredArray(intParticleNumber, tbpParticlePose(intParticleNumber).Location.X, tbpParticlePose(intParticleNumber).Location.Y) >= sngBotRadiusSquared Then _
                ftnBestParticle = intParticleNumber
        Next

    End Function

    ''' <summary>
    ''' A strict greater-than keeps the lower index on ties.
    ''' </summary>
    Function ftnWorstParticle() As Integer
        ftnWorstParticle = 0
        For intParticleNumber As Integer = 1 To intParticles - 1
            If sngPoseErrorAvg(intParticleNumber) > sngPoseErrorAvg(ftnWorstParticle) Then
                ftnWorstParticle = intParticleNumber
            End If
        Next
    End Function

    ''' <summary>
    ''' Shifts every particle by the same offset and resets the start and proposal poses, so the
    ''' next move is measured from the shifted pose. Does nothing when boolSlam is False.
    ''' </summary>
    Sub subChangeParticlePose(ByVal intOffsetX As Integer, ByVal intOffsetY As Integer, ByVal intOffsetOrientation As Integer)
        Try
            If boolSlam = False Then Exit Sub
            frmDebug.subWriteLogs(" subChangeParticlePose :  " & intOffsetX & ", " & intOffsetY & " at " & intOffsetOrientation)
            For intparticleIndex As Integer = 0 To intParticles - 1
                frmDebug.WritePose(ftnElapsedTimeS() & " subChangeParticlePose:    old " & intparticleIndex, tbpParticlePose(intparticleIndex))
                tbpParticlePose(intparticleIndex).Orientation = ftnConvertTo360(tbpParticlePose(intparticleIndex).Orientation + intOffsetOrientation)
                tbpParticlePose(intparticleIndex).Location.X += intOffsetX
                tbpParticlePose(intparticleIndex).Location.Y += intOffsetY
                frmDebug.WritePose(ftnElapsedTimeS() & " subChangeParticlePose:   new " & intparticleIndex, tbpParticlePose(intparticleIndex))
                tbpParticleStartPose(intparticleIndex) = tbpParticlePose(intparticleIndex)
                tbpParticleProposalPose(intparticleIndex) = tbpParticlePose(intparticleIndex)

            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subChangeParticlePose :  " & ex.ToString)
        End Try
    End Sub

End Module
End Namespace
