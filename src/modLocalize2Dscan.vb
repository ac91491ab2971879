' Estimates the robot's pose by matching range scans against the map, along two separate paths. In
' the first, ftnLocalizeFrom2DScan_Top calls ftn2dLocalize. That function waits for fresh Kinect
' vectors, checks that the scan is not a flat wall, and runs ftnPoseFrom2DScan: a coarse search
' and then a fine grid search in ftnPoseWithLowestAvgRangeError, scored by ftnRMS_RangeError,
' which merges the Kinect error from ftnScanToMapRMS_Error with the rangefinder error from
' ftnRangerToMapRMS_Error. In the second path, ftnLocalizeFrom2DScanTop matches the scan against
' one particle's map through the particle overload of ftnPoseFrom2DScan and
' ftnPoseWithLowestParticleError. Module-level flags stop the first path from running twice at
' once and let a waiting caller abort a running search. trvScanVectorsCopy must be assigned in
' ftn2dLocalize before the scoring functions read it.
Option Explicit On

Imports System.Threading


Namespace TorreRio
Module modLocalize2Dscan


    ''' <summary>
    ''' Thresholds on the best scan error after ftnPoseWithLowestAvgRangeError converts it with
    ''' ftnMapUnitsToInches; lower is better. In ftnLocalizeFrom2DScan_Top an error under
    ''' sngGoodMatch takes the scan pose and an error under sngWeakMatch averages it with the
    ''' estimate. ftnPoseUncertaintyFrom2DScan uses all three to pick how far to shrink the
    ''' uncertainty.
    ''' </summary>
    Public Const sngWeakMatch As Single = 0.5
    Public Const sngGoodMatch As Single = 0.35
    Public Const sngExcellentMatch As Single = 0.25
    ''' <summary>
    ''' Set just before ftnLocalizeFrom2DScan_Top starts its scan match, and cleared at the end of
    ''' the Try or in the Catch. A second call that finds it set waits for it to clear instead of
    ''' starting its own match.
    ''' </summary>
    Private bool2DScanLocalizationInProgress As Boolean = False

    ''' <summary>
    ''' Assigned from trvScanVectors in ftn2dLocalize once the Kinect signals fresh vectors;
    ''' ftnScanToMapRMS_Error reads indices 0 to 127 from it while scoring candidate poses.
    ''' </summary>
    Private trvScanVectorsCopy(0 To 128) As typeRangeVector
    ''' <summary>
    ''' Returns the estimate, the scan pose, or their average, depending on the match error.
    ''' Example: an error of 0.30 is under sngGoodMatch, so the scan pose is taken; 0.42 is under
    ''' sngWeakMatch, so ftnFindAvgPose blends the two poses; 0.60 keeps the estimate.
    ''' boolGood2DLocalization ends True only when ftnValidatePose sets it.
    ''' </summary>
    Function ftnLocalizeFrom2DScan_Top(ByRef tbpEstimatedPose As typeBotPose, ByVal tbpReferencePose As typeBotPose, boolBotIsMoving As Boolean, _
                                          ByRef boolGood2DLocalization As Boolean, ByRef sngRMS_Error As Single) As typeBotPose
        ' returns Global Automap coordinates
        Dim tbpLocalizedPose As typeBotPose
        Try
            ' Starts the reported error at a poor value, so a call that skips scanning reports a
            ' failed match.
            sngRMS_Error = sngOneDotFiveSigma
            If boolBotIsMoving Or ftnIAmLost(tbpEstimatedPose) Then
                ' Fewer beams are sampled while moving or lost, never under 16. With a default of
                ' 128 that is 64 moving and 128 still; with a default of 20 it is 16 moving,
                ' because Max(16, 10) gives 16.
                intNumberOfBeams = Math.Max(16, intNumberOfBeamsDefault \ 2)
            Else
                intNumberOfBeams = Math.Max(16, intNumberOfBeamsDefault)
            End If
            boolGood2DLocalization = False
            boolAbortLocalization = False
            ' Default result whenever scanning is skipped or fails.
            tbpLocalizedPose = tbpEstimatedPose

            ' Scanning runs only with a Kinect or rangers present, and not when stopped or in
            ' simulated movement; otherwise the estimate comes back with the error left at
            ' sngOneDotFiveSigma.
            If (boolKinectConnected Or boolRangersAreEnabled) And Not boolStop And Not boolSimulatedMovement Then
                ' SHOULD BE BETTER AT LOW LEVEL
                Dim strStatusSaved As String = strStatusDriving
                Dim boolTwoDScanIsPossible As Boolean = False
                ' Pumping UI events only while stationary keeps the display responsive without
                ' delaying a scan taken on the move.
                If Not boolBotIsMoving Then subDoEventsIfMainThread()
                ' If another call is mid-match, boolAbortLocalization asks its
                ' ftnPoseWithLowestAvgRangeError loop to quit. This call then polls every 25 ms,
                ' for up to 12 seconds, until the other call clears its flag. On timeout it
                ' returns a dead-reckoning pose and skips scan matching.
                If bool2DScanLocalizationInProgress Then
                    Dim timeOut As Date = Now.AddMilliseconds(12000)
                    While bool2DScanLocalizationInProgress And Not boolStop
                        boolAbortLocalization = True
                        subDoEventsIfMainThread()
                        Thread.Sleep(25)
                        If Now() >= timeOut Then
                            tbpLocalizedPose = ftnLocalizeUsingDeadReckoning(tbpLocalizedPose, 0, tbpTargetPoseGlobal)
                            frmDebug.subWriteLogs(Color.Green, "  ftnLocalizeFrom2DScan_Top timeOut ")
                            Return tbpLocalizedPose
                        End If
                    End While
                End If
                ' Cleared again so that this call's own search is not cancelled by the abort
                ' request it raised while waiting.
                boolAbortLocalization = False
                bool2DScanLocalizationInProgress = True
                ' ftn2dLocalize reports, through boolTwoDScanIsPossible, whether its own
                ' distance-and-angle acceptance rule passed; only then is the scan pose considered
                ' at all.
                Dim tbpScanPose As typeBotPose = ftn2dLocalize(tbpEstimatedPose, boolTwoDScanIsPossible, sngRMS_Error)

                If boolTwoDScanIsPossible Then
                    If sngRMS_Error < sngGoodMatch Then
                        tbpLocalizedPose = tbpScanPose
                    ElseIf sngRMS_Error < modLocalize2Dscan.sngWeakMatch Then
                        tbpLocalizedPose = ftnFindAvgPose(tbpEstimatedPose, tbpScanPose, 0)
                    End If
                    ' Whatever pose was chosen goes through ftnMinPoseUncertainty before
                    ' validation.
                    tbpLocalizedPose = ftnMinPoseUncertainty(tbpLocalizedPose)
                    ' While moving, validation compares against the estimate instead of the given
                    ' reference. tbpReferencePose is ByVal, so the caller's copy is untouched.
                    If boolBotIsMoving Then tbpReferencePose = tbpEstimatedPose
                    tbpLocalizedPose = ftnValidatePose(tbpLocalizedPose, tbpReferencePose, boolGood2DLocalization)
                Else
                    tbpLocalizedPose = tbpEstimatedPose
                End If
                ' Status text, drawing and logging happen only when stationary, so a moving robot
                ' is not slowed by GUI work.
                If Not boolBotIsMoving Then
                    ' Appends the error to the saved status, giving for example "... 2D=0.31; ".
                    strStatusDriving = strStatusSaved & " 2D=" & FormatNumber(sngRMS_Error, 2) & "; "
                    frmTorreRioTop.subGuiUpdate()
                    ' Scan vectors are drawn in green only after a validated localization.
                    If boolGood2DLocalization Then subDrawScanVectors(tbpScanPose, True)
                    frmDebug.WritePose(modLocalizeDeadReckoning.ftnElapsedTime() & "       Pose Derived From 2D Scan Data  ", tbpScanPose)
                    If boolGood2DLocalization Then
                        frmDebug.subWriteLogs(Color.Green, "                         Scan Coefficient = " & FormatNumber(sngRMS_Error, 2))
                    Else
                        frmDebug.subWriteLogs(Color.Red, "                           Scan Coefficient = " & FormatNumber(sngRMS_Error, 2) & "   (localization failed)")
                    End If
                End If
            End If
            ' Cleared on the normal path as well as in the Catch, so a later caller does not sit
            ' out the 12-second wait.
            bool2DScanLocalizationInProgress = False
        Catch ex As Exception
            bool2DScanLocalizationInProgress = False
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocalizeFrom2DScan_Top")
        End Try
        Return tbpLocalizedPose
    End Function
    ''' <summary>
    ''' Draws only when boolShowMore is set, the robot is still, and the call is on the UI thread
    ''' (InvokeRequired is False). Kinect beams start from the pose shifted by tmcScanVectorOffset.
    ''' Rangefinder beams start from the pose location and are drawn only for green calls, which
    ''' also pause 100 ms afterwards. It reads all 640 entries of trvScanVectors, while the scoring
    ''' code reads trvScanVectorsCopy 0 to 127.
    ''' </summary>
    Sub subDrawScanVectors(tbpPose As typeBotPose, boolGreen As Boolean)
        Try
            If boolShowMore And Not boolBotIsMoving And Not frmTorreRioTop.InvokeRequired Then
                If boolKinectConnected Then
                    ' The sensor origin is the pose location moved by tmcScanVectorOffset, so
                    ' beams are drawn from where the Kinect sits.
                    Dim tmcCurrentLocation As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpPose, tmcScanVectorOffset)
                    Dim incrementSinceBeamHitTheWall As Short
                    ' The scan loop fills 640 beams, each with its own angle. The draw step is
                    ' 640 \ default with a minimum of 2: a default of 128 draws every 5th beam.
                    ' Beams with zero range are not drawn.
                    incrementSinceBeamHitTheWall = Math.Max(CShort(640 \ intNumberOfBeamsDefault), 2)
                    For intBeamIndex As Short = 0 To 639 Step incrementSinceBeamHitTheWall
                        If trvScanVectors(intBeamIndex).sngRange > 0 Then subDrawVector(tmcCurrentLocation, trvScanVectors(intBeamIndex).sngRange, ftnConvertTo360(tbpPose.Orientation + trvScanVectors(intBeamIndex).sngAngle), boolGreen)
                    Next
                End If
                If boolRangersAreEnabled And boolGreen Then
                    ' Sized to intHighestEnabledRangerNumber. Index 0 is never filled because
                    ' rangefinders are numbered from 1.
                    Dim trvRangerBeams(0 To intHighestEnabledRangerNumber) As typeRangeVector
                    For intRangeFinderNumber As Short = 1 To intHighestEnabledRangerNumber
                        If trfRangeFinders(intRangeFinderNumber).boolEnable Then
                            trvRangerBeams(intRangeFinderNumber) = frmRangeFinder.ftnRangeFinderVector(tbpPose, intRangeFinderNumber, _
                                                        trfRangeFinders(intRangeFinderNumber).sngRange, trfRangeFinders(intRangeFinderNumber).intOrientation)
                            subDrawVector(tbpPose.Location, trvRangerBeams(intRangeFinderNumber).sngRange, ftnConvertTo360(tbpPose.Orientation + trvRangerBeams(intRangeFinderNumber).sngAngle), boolGreen)
                        End If
                    Next
                End If
                ' The pause after a green draw leaves the successful scan on screen briefly.
                If boolGreen Then subWait(100)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subDrawScanVectors")
        End Try
    End Sub
    ''' <summary>
    ''' Re-entry guard for ftn2dLocalize. A call made while it is set skips scanning and returns the
    ''' estimate without writing boolGood2DLocalization or sngRMS_Error.
    ''' </summary>
    Dim boolftn2dLocalizeInProgress As Boolean = False
    ''' <summary>
    ''' Raised by a waiting ftnLocalizeFrom2DScan_Top. ftnPoseWithLowestAvgRangeError checks it once
    ''' per X column and then returns the estimate with sngTwoSigma.
    ''' </summary>
    Private boolAbortLocalization As Boolean = False
    ''' <summary>
    ''' Acceptance depends on how far the match moved the pose. A shift over sngFiveInches or a turn
    ''' over 6 degrees needs an error at or below sngGoodMatch; a smaller change only needs an error
    ''' under sngWeakMatch. Example: an 0.40 error with a large jump is rejected, and the same error
    ''' with a small correction is accepted. On a Kinect timeout the function leaves early with the
    ''' estimate and without setting boolGood2DLocalization.
    ''' </summary>
    Public Function ftn2dLocalize(ByVal tbpEstimatedPose As typeBotPose, ByRef boolGood2DLocalization As Boolean, ByRef sngRMS_Error As Single) As typeBotPose
        ftn2dLocalize = tbpEstimatedPose
        Try
            If Not boolftn2dLocalizeInProgress Then
                boolftn2dLocalizeInProgress = True
                sngRMS_Error = modPublicDeclarations.sngOneDotFiveSigma

                If Not boolBotIsMoving Then frmRangeFinder.subGetRangerReadings()
                ' And binds tighter than Or, so this reads as boolKinectConnected Or
                ' (boolRangersAreEnabled And Not boolBotIsMoving).
                If boolKinectConnected Or boolRangersAreEnabled And Not boolBotIsMoving Then
                    ' Kinect gets no more current readings if boolBotIsMoving 

                    If boolKinectConnected Then
                        ' Waits up to one second for the Kinect loop's signal before taking
                        ' vectors; trvScanVectorsCopy is then assigned for the scoring functions
                        ' to read.
                        If evntVectorsAreFresh.WaitOne(1000) Then
                            If boolDebugKinect Then frmDebug.subWriteLogs(Color.Black, "  Kinect Vectors acquired by ftn2dLocalize:  " & modLocalizeDeadReckoning.ftnElapsedTime() & vbNewLine)
                            trvScanVectorsCopy = trvScanVectors
                            subDrawScanVectors(tbpEstimatedPose, False)

                        Else
                            frmDebug.subWriteLogs(Color.Green, "  TimeOut waiting for Kinect vectors")
                            boolftn2dLocalizeInProgress = False
                            Exit Function
                        End If
                    End If
                    If boolKinectConnected Then
                        ' Matching runs only when the scan has a range jump between sampled
                        ' neighbours. A featureless wall leaves the result as the estimate and the
                        ' error at sngOneDotFiveSigma.
                        If ftnNonFlatWall() Then
                            ftn2dLocalize = ftnPoseFrom2DScan(tbpEstimatedPose, sngRMS_Error)
                        End If
                    End If
                End If
                ' Compares the matched pose with the incoming estimate to choose the stricter or
                ' looser error threshold below.
                If ftnDistanceBetweenLocations(tbpEstimatedPose.Location, ftn2dLocalize.Location) > sngFiveInches Or ftnAngleDifference(tbpEstimatedPose.Orientation, ftn2dLocalize.Orientation) > 6 Then
                    boolGood2DLocalization = (sngRMS_Error <= modLocalize2Dscan.sngGoodMatch)
                Else
                    boolGood2DLocalization = (sngRMS_Error < modLocalize2Dscan.sngWeakMatch)
                End If
            End If
            boolftn2dLocalizeInProgress = False
        Catch ex As Exception
            boolftn2dLocalizeInProgress = False
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftn2dLocalize")
        End Try
    End Function
    ''' <summary>
    ''' Coarse-to-fine search. The first pass covers the full incoming uncertainty, stepping
    ''' location by sngFourInches and orientation by 2 degrees. The window is then reset to
    ''' sngFourInches / sngGridSize cells and 4 degrees around that best pose, and the second pass
    ''' steps by sngOneInch and 1 degree. Only the second pass's error reaches the caller.
    ''' </summary>
    Function ftnPoseFrom2DScan(ByVal tbpEstimatedPose As typeBotPose, ByRef sngRMS_Error As Single) As typeBotPose
        ' return the "best" pose for robot in map coordinates using typeBotPose array
        ' not valid if robot is moving
        Try
            sngRMS_Error = 0
            ftnPoseFrom2DScan = ftnPoseWithLowestAvgRangeError(tbpEstimatedPose, sngRMS_Error, sngFourInches, 2)
            ftnPoseFrom2DScan.LocationUncertainty.X = CShort(sngFourInches / sngGridSize)
            ftnPoseFrom2DScan.LocationUncertainty.Y = ftnPoseFrom2DScan.LocationUncertainty.X
            ftnPoseFrom2DScan.OrientationUncertainty = 4
            ' Starts from the coarse pass's best pose with the narrowed window set just above.
            ftnPoseFrom2DScan = ftnPoseWithLowestAvgRangeError(ftnPoseFrom2DScan, sngRMS_Error, sngOneInch, 1)
        Catch ex As Exception
            ' On exception the estimate is returned, and sngRMS_Error keeps whatever value was
            ' last written.
            ftnPoseFrom2DScan = tbpEstimatedPose
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnPoseFrom2DScan")
        End Try
    End Function

    ''' <summary>
    ''' Thresholds for the particle-map match error of ftnPoseFrom2DScan: the mean, over the beams
    ''' that end on known cells, of intDistanceFromWallSquaredArray at the beam's end, a squared
    ''' distance in cells. Under sngLowError (2 cells) a scan may be written into the particle's map,
    ''' under sngOkError (3 cells) the matched pose is taken, and from sngUnacceptableError (5 cells,
    ''' one sigma at a one-inch grid) on the localization counts as failed.
    ''' </summary>
    Public Const sngLowError As Single = 4
    Public Const sngOkError As Single = 9
    Public Const sngUnacceptableError As Single = 25

    ''' <summary>
    ''' Localizes from a fresh scan against one particle's map. The Hero sweeps its sonar; the URG
    ''' and Kinect loops signal evntVectorsAreFresh after each scan, and the wait takes the next one.
    ''' A match under sngOkError gives the matched pose; otherwise the estimate comes back unchanged.
    ''' </summary>
    Function ftnLocalizeFrom2DScanTop(ByVal tbpEstimatedPose As typeBotPose, ByVal intParticleNumber As Integer, ByRef boolGood2DLocalization As Boolean, ByRef sngError As Single) As typeBotPose
        ' Defaults report failure, so any early exit or exception returns the estimate with
        ' sngUnacceptableError.
        ftnLocalizeFrom2DScanTop = tbpEstimatedPose
        boolGood2DLocalization = False
        sngError = sngUnacceptableError
        Try
            Dim boolScanIsFresh As Boolean
            ' A Hero robot fetches its own scan. Otherwise the event is Reset before waiting, so
            ' only a scan signalled after this point counts, for up to 3 seconds. With neither
            ' source, boolScanIsFresh stays False and nothing is matched.
            If boolHeroSelected Then
                boolScanIsFresh = ftnGetHeroScanVectors()
            ElseIf ftnScannerConnected() Then
                evntVectorsAreFresh.Reset()
                boolScanIsFresh = evntVectorsAreFresh.WaitOne(3000)
            End If
            If boolScanIsFresh Then
                Dim tbpScanPose As typeBotPose = ftnPoseFrom2DScan(tbpEstimatedPose, intParticleNumber, sngError)
                ' Example: an error of 6.5 is under 9, so the matched pose is returned. An error
                ' of 12 returns the estimate but still reports 12 through sngError.
                boolGood2DLocalization = (sngError < sngOkError)
                If boolGood2DLocalization Then ftnLocalizeFrom2DScanTop = tbpScanPose
            End If
            ' The log line records both freshness and error, even when the scan was stale.
            If boolDebugLocalize2D Then frmDebug.WritePose(ftnElapsedTimeS() & " ftnLocalizeFrom2DScanTop: fresh " & boolScanIsFresh & ", error " & FormatNumber(sngError, 2), ftnLocalizeFrom2DScanTop)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnLocalizeFrom2DScanTop :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Scan match against one particle's map: a two-cell, two-degree search over the pose
    ''' uncertainty, then a one-cell, one-degree search two steps around the best. The error (see
    ''' sngLowError) is returned ByRef. A match under sngOkError narrows the uncertainty to four
    ''' cells and four degrees; otherwise the incoming uncertainty is kept.
    ''' </summary>
    Function ftnPoseFrom2DScan(ByVal tbpEstimatedPose As typeBotPose, ByVal intParticleNumber As Integer, ByRef sngError As Single) As typeBotPose
        ' On exception the estimate is returned and sngError is forced to sngUnacceptableError, so
        ' callers see a failed match.
        Try
            ftnPoseFrom2DScan = ftnPoseWithLowestParticleError(tbpEstimatedPose, intParticleNumber, sngError, 2)
            ' The fine pass searches ±2 cells and ±2 degrees at step 1 around the coarse best: 5 ×
            ' 5 locations × 5 orientations, or 125 candidates at most.
            ftnPoseFrom2DScan.LocationUncertainty = ftnConvertToTMC(2, 2)
            ftnPoseFrom2DScan.OrientationUncertainty = 2
            ftnPoseFrom2DScan = ftnPoseWithLowestParticleError(ftnPoseFrom2DScan, intParticleNumber, sngError, 1)
            If sngError < sngOkError Then
                ' Math.Min only narrows: an incoming uncertainty of 10 cells becomes 4, while 3
                ' stays 3.
                ftnPoseFrom2DScan.LocationUncertainty.X = Math.Min(tbpEstimatedPose.LocationUncertainty.X, 4)
                ftnPoseFrom2DScan.LocationUncertainty.Y = Math.Min(tbpEstimatedPose.LocationUncertainty.Y, 4)
                ftnPoseFrom2DScan.OrientationUncertainty = Math.Min(tbpEstimatedPose.OrientationUncertainty, 4)
            Else
                ' Restores the incoming uncertainty, because the search window written above would
                ' otherwise leak into the result.
                ftnPoseFrom2DScan.LocationUncertainty = tbpEstimatedPose.LocationUncertainty
                ftnPoseFrom2DScan.OrientationUncertainty = tbpEstimatedPose.OrientationUncertainty
            End If
        Catch ex As Exception
            ftnPoseFrom2DScan = tbpEstimatedPose
            sngError = sngUnacceptableError
            frmDebug.subWriteLogs(" EXCEPTION in ftnPoseFrom2DScan :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Tries every pose in the uncertainty window at intStep cells and degrees. Beams are traced as
    ''' subConvertScanToMapOccupencyOdds writes them (sensor offset rotated by the pose, range in
    ''' cells). Beams with no return, or ending off the map, in grey space or, in SLAM, on unknown
    ''' cells (odds 16), are left out; under a quarter of the sampled beams left gives the largest
    ''' error.
    ''' </summary>
    Function ftnPoseWithLowestParticleError(ByVal tbpEstimatedPose As typeBotPose, ByVal intParticleNumber As Integer, ByRef sngErrorBest As Single, ByVal intStep As Integer) As typeBotPose
        ' The error starts at intTotallySafeDistanceFromWallSquared, so a candidate must score
        ' under it. If none does, the estimate comes back with that starting error.
        ftnPoseWithLowestParticleError = tbpEstimatedPose
        sngErrorBest = intTotallySafeDistanceFromWallSquared
        ' Beam stride. intBeamStep 1 or 2 gives 4, 3 gives 3 (4 \ 3 = 1), and 4 or more keeps
        ' intBeamStep.
        Dim intBeamStepLocal As Integer = intBeamStep * Math.Max(1, 4 \ intBeamStep)
        ' intBeams lists the indices of usable beams; intEndX and intEndY hold each beam's end
        ' offset from the robot cell for the current orientation.
        Dim intBeams(639), intEndX(639), intEndY(639) As Integer
        Dim intBeamCount As Integer = 0
        For intBeam As Integer = 0 To 639 Step intBeamStepLocal
            ' Both range limits are strict, and the lower one is at least sngBotRadius, so returns
            ' from the robot's own body are dropped.
            If trvScanVectors(intBeam).sngRange > Math.Max(sngBotRadius, intScanVectorsMinRangeInches) And trvScanVectors(intBeam).sngRange < intScanVectorsMaxRangeInches Then
                intBeams(intBeamCount) = intBeam
                intBeamCount += 1
            End If
        Next
        ' With no usable beam there is nothing to score, so the estimate returns with the starting
        ' error.
        If intBeamCount = 0 Then Return tbpEstimatedPose
        ' The orientation counter may run below 0 or above 359. Sine and cosine accept any angle,
        ' and ftnConvertTo360 normalizes it only when a best pose is stored.
        For intOrientation As Integer = tbpEstimatedPose.Orientation - tbpEstimatedPose.OrientationUncertainty To tbpEstimatedPose.Orientation + tbpEstimatedPose.OrientationUncertainty Step intStep
            If boolStop Then Exit For
            ' 0.017453 converts degrees to radians.
            Dim sngCos As Single = Math.Cos(intOrientation * 0.017453)
            Dim sngSin As Single = Math.Sin(intOrientation * 0.017453)
            ' The sensor offset is rotated by the candidate orientation. The Y result is negated,
            ' as is the beam sine below, so the end points follow the map's row direction.
            Dim intOffsetX As Integer = Math.Round(tmcScanVectorOffset.X * sngCos - tmcScanVectorOffset.Y * sngSin)
            Dim intOffsetY As Integer = -Math.Round(tmcScanVectorOffset.Y * sngCos + tmcScanVectorOffset.X * sngSin)
            For intIndex As Integer = 0 To intBeamCount - 1
                Dim sngAngle As Single = (trvScanVectors(intBeams(intIndex)).sngAngle + intOrientation) * 0.017453
                ' End offsets are computed once per orientation and reused for every X,Y
                ' candidate, so each candidate costs only additions and array lookups.
                intEndX(intIndex) = intOffsetX + Math.Round(trvScanVectors(intBeams(intIndex)).sngRange * Math.Cos(sngAngle))
                intEndY(intIndex) = intOffsetY + Math.Round(trvScanVectors(intBeams(intIndex)).sngRange * -Math.Sin(sngAngle))
            Next
            ' The search window is clamped to the map, so candidate cells are always valid
            ' indices.
            For intX As Integer = Math.Max(tbpEstimatedPose.Location.X - tbpEstimatedPose.LocationUncertainty.X, 0) To Math.Min(tbpEstimatedPose.Location.X + tbpEstimatedPose.LocationUncertainty.X, intMapWidth - 1) Step intStep
                For intY As Integer = Math.Max(tbpEstimatedPose.Location.Y - tbpEstimatedPose.LocationUncertainty.Y, 0) To Math.Min(tbpEstimatedPose.Location.Y + tbpEstimatedPose.LocationUncertainty.Y, intMapHeight - 1) Step intStep
                    ' Candidate cells occupied in this particle's map cannot hold the robot and
                    ' are skipped.
                    If Not boolOccupiedCell(intParticleNumber, intX, intY) Then
                        Dim lngErrorSum As Long = 0
                        Dim intValidBeams As Integer = 0
                        For intIndex As Integer = 0 To intBeamCount - 1
                            Dim intCellX As Integer = intX + intEndX(intIndex)
                            Dim intCellY As Integer = intY + intEndY(intIndex)
                            If intCellX >= 0 And intCellY >= 0 And intCellX < intMapWidth And intCellY < intMapHeight Then
                                ' AndAlso short-circuits, so the particle's occupancy odds are
                                ' read only in SLAM mode.
                                If Not boolGreySpace(intCellX, intCellY) AndAlso Not (boolSlam AndAlso byteParticleMapOccupencyOdds(intParticleNumber, intCellX, intCellY) = 16) Then
                                    lngErrorSum += intDistanceFromWallSquaredArray(intParticleNumber, intCellX, intCellY)
                                    intValidBeams += 1
                                End If
                            End If
                        Next
                        ' Coverage rule: with 100 sampled beams, 24 valid beams are rejected and
                        ' 25 are accepted. When intValidBeams is 0 the first test fails, and
                        ' AndAlso skips the division.
                        If intValidBeams * 4 >= intBeamCount AndAlso lngErrorSum / intValidBeams < sngErrorBest Then
                            ' The comparison is strict, so on a tie the first candidate wins, in
                            ' order of lowest orientation, then X, then Y.
                            sngErrorBest = lngErrorSum / intValidBeams
                            ftnPoseWithLowestParticleError.Location = ftnConvertToTMC(intX, intY)
                            ftnPoseWithLowestParticleError.Orientation = ftnConvertTo360(intOrientation)
                        End If
                    End If
                Next
            Next
        Next
    End Function
    ''' <summary>
    ''' Each candidate is scored twice. The end-point baseline (True) acts as a gate and must beat
    ''' the best baseline so far. The full error (False) is then multiplied by a distance penalty
    ''' and must beat the best full error. The final error is converted with ftnMapUnitsToInches and
    ''' used to narrow the uncertainty.
    ''' </summary>
    Function ftnPoseWithLowestAvgRangeError(tbpEstimatedPose As typeBotPose, ByRef sngRMS_ErrorBest As Single, intLocationStep As Short, intOrientationStep As Short) As typeBotPose
        ' Nested in ftn2dLocalize. This is where the heavy lifting happens, comparing the current scan vs. the map to find how many inches the current
        'scan is off from the best possible scan. The smaller the best number, the better.
        ' returns Best Estimated Pose calculated from Valid Beams of Scan Vectors with Walls or Other Objects in the Map
        Dim tbpTestPose As typeBotPose
        Dim boolBetterThanAdjacent As Boolean = False
        Dim intValidBeamCounter As Short = 0
        Dim intValidCloseBeamCounter As Short = 0
        Dim intStartLocationX, intEndLocationX As Short
        Dim intStartLocationY, intEndLocationY As Short
        Dim intStartOrientationAngle, intEndOrientationAngle As Short
        Dim sngRMS_ErrorOfBestBase As Single
        Try
            tbpTestPose = tbpEstimatedPose
            boolBetterThanAdjacent = False
            intValidBeamCounter = 0
            intValidCloseBeamCounter = 0
            ftnPoseWithLowestAvgRangeError = tbpEstimatedPose

            ' Decide range to apply the array derived scan to
            intStartLocationX = tbpEstimatedPose.Location.X - tbpEstimatedPose.LocationUncertainty.X
            intEndLocationX = tbpEstimatedPose.Location.X + tbpEstimatedPose.LocationUncertainty.X
            intStartLocationY = tbpEstimatedPose.Location.Y - tbpEstimatedPose.LocationUncertainty.Y
            intEndLocationY = (tbpEstimatedPose.Location.Y + tbpEstimatedPose.LocationUncertainty.Y)

            ' limit them to the map edges (or AutomapSize)
            subCheckMapArrayLimits(intStartLocationX, intEndLocationX, intStartLocationY, intEndLocationY)
            ' The orientation range comes from the estimate through subFindStartEndAngles,
            ' matching the location window clamped just above.
            subFindStartEndAngles(tbpEstimatedPose, intStartOrientationAngle, intEndOrientationAngle)


            ' Both best values start from the unmoved estimate, so a candidate must beat it. The
            ' second call overwrites intValidBeamCounter.
            sngRMS_ErrorOfBestBase = ftnRMS_RangeError(tbpEstimatedPose, True, intValidBeamCounter)
            sngRMS_ErrorBest = ftnRMS_RangeError(tbpEstimatedPose, False, intValidBeamCounter)

            If boolDebugLocalize2D And Not boolBotIsMoving Then
                frmDebug.subWriteLogs(Color.Green, " ================ Starting sngRMS_ErrorBest = " & FormatNumber(sngRMS_ErrorBest, 3) & "==============================")
                frmDebug.subWriteLogs(Color.Green, " Pose =  " & tbpEstimatedPose.Location.X & ",  " & tbpEstimatedPose.Location.Y & " at " & tbpEstimatedPose.Orientation & " degrees")
                frmDebug.subWriteLogs(Color.Green, " intLocationStep = " & intLocationStep)
                frmDebug.subWriteLogs(Color.Green, " intValidBeamCounter = " & intValidBeamCounter)
            End If
            With tbpTestPose
                ' The With block loops over fields of the local copy tbpTestPose. Abort and stop
                ' are checked once per X column, and an abort returns sngTwoSigma without the
                ' inches conversion.
                For .Location.X = intStartLocationX To intEndLocationX Step intLocationStep
                    If boolStop Or boolAbortLocalization Then
                        ftnPoseWithLowestAvgRangeError = tbpEstimatedPose
                        sngRMS_ErrorBest = modPublicDeclarations.sngTwoSigma
                        Exit Function
                    End If
                    For .Location.Y = intStartLocationY To intEndLocationY Step intLocationStep
                        ' For modNavigateMap.subCheckScanVectorEndPointsToMap(frmTorreRio.tbmSlamMap, trvScanVectors(intBeamIndex).tmcEndPoint) To work,  the end pounts must be INSIDE an object (using a buffer of at least +-1)
                        If Not ftnInWall(.Location) Then
                            For .Orientation = intStartOrientationAngle To intEndOrientationAngle Step intOrientationStep
                                .Orientation = ftnConvertTo360(.Orientation)
                                ' Pruning: when a baseline exceeds Min(half the best baseline,
                                ' 1.5), the next orientation step is skipped. Example: with a best
                                ' baseline of 2.0 the limit is 1.0, so a baseline of 1.2 skips the
                                ' next angle. The flag is not reset between rows and columns.
                                If boolBetterThanAdjacent Then
                                    boolBetterThanAdjacent = False
                                Else
                                    Dim sngRMS_ErrorBaseLine As Single = ftnRMS_RangeError(tbpTestPose, True, intValidCloseBeamCounter)

                                    ' 0.5 is a magic number that limits how far off the base scan matches the test scan
                                    If sngRMS_ErrorBaseLine > Math.Min(sngRMS_ErrorOfBestBase * 0.5, 1.5) Then boolBetterThanAdjacent = True
                                    If sngRMS_ErrorBaseLine < sngRMS_ErrorOfBestBase Then
                                        Dim sngRMS_TestError = ftnRMS_RangeError(tbpTestPose, False, intValidCloseBeamCounter)
                                        ' Penalty for straying from the estimate. With the
                                        ' location part at zero and a 10-degree turn, the factor
                                        ' is 10 / 500 + 1 = 1.02, so a raw error of 0.30 competes
                                        ' as 0.306.
                                        Dim sngRMS_UncertaintyCoefficient = (ftnMapUnitsToInches(Math.Abs(tbpEstimatedPose.Location.Y - .Location.Y) + Math.Abs(tbpEstimatedPose.Location.X - .Location.X)) * sngGridSize + Math.Abs(ftnAngleDifference(tbpEstimatedPose.Orientation, .Orientation))) / 500 + 1
                                        If sngRMS_TestError * sngRMS_UncertaintyCoefficient < sngRMS_ErrorBest Then
                                            If boolDebugLocalize2D And Not boolBotIsMoving Then
                                                frmDebug.subWriteLogs(Color.Green, " ===================================================================")
                                                frmDebug.subWriteLogs(Color.Green, "  New sngRMS_ErrorBest = " & FormatNumber(sngRMS_TestError, 3))
                                                frmDebug.subWriteLogs(Color.Green, " Pose =  " & .Location.X & ",  " & .Location.Y & " at " & .Orientation & " degrees")
                                                frmDebug.subWriteLogs(Color.Green, " intLocationStep = " & intLocationStep)
                                                frmDebug.subWriteLogs(Color.Green, " intValidBeamCounter = " & intValidCloseBeamCounter)
                                            End If
                                            ' Only the test pose is kept here; the stored error is
                                            ' the raw test error, not the penalized value used in
                                            ' the comparison.
                                            ftnPoseWithLowestAvgRangeError = tbpTestPose
                                            sngRMS_ErrorOfBestBase = sngRMS_ErrorBaseLine
                                            sngRMS_ErrorBest = sngRMS_TestError
                                            intValidBeamCounter = intValidCloseBeamCounter
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End With
            ' The best error is converted before uncertainty narrowing and before callers compare
            ' it with sngGoodMatch and sngWeakMatch.
            sngRMS_ErrorBest = ftnMapUnitsToInches(sngRMS_ErrorBest)
            ftnPoseWithLowestAvgRangeError.Orientation = ftnConvertTo360(ftnPoseWithLowestAvgRangeError.Orientation)
            ' The incoming uncertainty is restored first, so ftnPoseUncertaintyFrom2DScan can only
            ' shrink it, according to the final error.
            ftnPoseWithLowestAvgRangeError.OrientationUncertainty = tbpEstimatedPose.OrientationUncertainty
            ftnPoseWithLowestAvgRangeError.LocationUncertainty = tbpEstimatedPose.LocationUncertainty
            ftnPoseWithLowestAvgRangeError = ftnPoseUncertaintyFrom2DScan(ftnPoseWithLowestAvgRangeError, sngRMS_ErrorBest)

        Catch ex As Exception
            ftnPoseWithLowestAvgRangeError = tbpEstimatedPose
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnPoseWithLowestAvgRangeError")
        End Try
    End Function
    ''' <summary>
    ''' Adds rangefinder error only while stationary. When both errors are under sngOneDotFiveSigma
    ''' they are blended by beam counts. Example: scan 0.3 over 64 beams and rangers 0.4 over 4 give
    ''' sqrt(19.2² + 1.6²) / 68 ≈ 0.283. Otherwise the ranger error is used alone if at least 12
    ''' ranger beams are valid; if not, the scan error stands.
    ''' </summary>
    Function ftnRMS_RangeError(tbpPossiblePose As typeBotPose, boolEndPointModel As Boolean, ByRef intValidBeamCounter As Short) As Single
        ' Finds the Average RMS Distance separation between the Scan End Points and the Map Objects (walls)
        ' For beams that start IN objects and end in the background, "best" is some intermediate location
        ' This gets called a lot, so execution time must be quick
        Try
            ftnRMS_RangeError = ftnScanToMapRMS_Error(tbpPossiblePose, intValidBeamCounter, boolEndPointModel)

            If Not boolBotIsMoving And boolRangersAreEnabled Then
                Dim intValidRangerBeamCounter As Short = 0
                Dim intRangerCounter As Short = 0
                Dim sngRangerRMS_Error As Single
                Dim trvRangerBeams(0 To intHighestEnabledRangerNumber) As typeRangeVector

                ' Replaces the array sized above with the one built from the current candidate
                ' pose.
                trvRangerBeams = ftnRangerBeamsRelativeBotCenter(tbpPossiblePose)
                sngRangerRMS_Error = ftnRangerToMapRMS_Error(tbpPossiblePose, intValidRangerBeamCounter, intRangerCounter, boolEndPointModel, trvRangerBeams)

                If ftnRMS_RangeError < sngOneDotFiveSigma And sngRangerRMS_Error < sngOneDotFiveSigma Then
                    ftnRMS_RangeError = Math.Sqrt((ftnRMS_RangeError * intNumberOfBeams) ^ 2 + (sngRangerRMS_Error * intRangerCounter) ^ 2) / (intNumberOfBeams + intRangerCounter)
                ElseIf intValidRangerBeamCounter >= 12 Then
                    ftnRMS_RangeError = sngRangerRMS_Error
                End If
                ' Valid ranger beams are added to the scan's count whatever branch chose the
                ' error.
                intValidBeamCounter = intValidBeamCounter + intValidRangerBeamCounter
            End If

        Catch ex As Exception
            ftnRMS_RangeError = modPublicDeclarations.sngOneDotFiveSigma
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnRMS_RangeError")
        End Try
    End Function
    ''' <summary>
    ''' Entries for disabled rangers, and index 0, keep their default values.
    ''' </summary>
    Function ftnRangerBeamsRelativeBotCenter(tbpEstimatedPose As typeBotPose) As typeRangeVector()
        ' This should only be called if boolRangersAreEnabled
        ' Rangers are off Center of Bot, Kinect is two feet in front of center
        Dim trvRangerBeams(0 To intHighestEnabledRangerNumber) As typeRangeVector
        Try


            If boolRangersAreEnabled Then

                ' Range Vectors are relative to the center of the tracks
                For intRangeFinderNumber As Short = 1 To intHighestEnabledRangerNumber
                    If trfRangeFinders(intRangeFinderNumber).boolEnable Then
                        trvRangerBeams(intRangeFinderNumber) = frmRangeFinder.ftnRangeFinderVector(tbpEstimatedPose, intRangeFinderNumber, _
                                                trfRangeFinders(intRangeFinderNumber).sngRange, trfRangeFinders(intRangeFinderNumber).intOrientation)
                    End If
                Next
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnRangerBeamsRelativeBotCenter")
        End Try
        Return trvRangerBeams
    End Function

    ''' <summary>
    ''' Samples trvScanVectorsCopy 0 to 127 with step CShort(128 / intNumberOfBeams), which is 1 for
    ''' 128 beams and 2 for 64. Each squared beam error is capped at 50. At most 128 samples keep
    ''' the Short sum at or under 6400. The result is sqrt(sum) / intNumberOfBeams, capped at
    ''' sngOneDotFiveSigma. Example: a sum of 200 over 64 beams gives 14.14 / 64 ≈ 0.22.
    ''' </summary>
    Public Function ftnScanToMapRMS_Error(ByVal tbpPossiblePose As typeBotPose, ByRef intValidBeamCounter As Short, ByVal boolEndPointModel As Boolean) As Single
        'Assume tbpPossiblePose (X, Y) are in pixels, orientation==0 is Robot is pointing to Right and angles are clockwise
        Dim sngTempRMS_Error As Single
        Dim intDistanceError As Short, intDistanceErrorCumulativeSquared As Short
        Try
            If boolKinectConnected Then
                sngTempRMS_Error = 0
                Dim tmcCurrentLocation As typeMapCoordinate
                Dim intBeamIndex As Short
                Dim boolEndPointNearWall As Boolean = False
                Dim trvStartVectorPlusBotPoseOrient As typeRangeVector
                intDistanceErrorCumulativeSquared = 0
                intValidBeamCounter = 0

                tmcCurrentLocation = ftnLocationFromEstimatedPose(tbpPossiblePose, modPublicDeclarations.tmcScanVectorOffset)
                For intBeamIndex = 0 To 127 Step CShort(128 / intNumberOfBeams)
                    ' Find Scan End Point in map coordinates
                    With trvStartVectorPlusBotPoseOrient
                        .sngAngle = ftnConvertTo360(trvScanVectorsCopy(intBeamIndex).sngAngle + tbpPossiblePose.Orientation)
                        .sngRange = trvScanVectorsCopy(intBeamIndex).sngRange

                        ' Math.Round(0.5) rounds to even, giving 0. Empty or over-177-inch beams
                        ' add nothing to the sum and are not counted valid.
                        If .sngRange = 0 Then
                            intDistanceError = Math.Round(0.5)
                        ElseIf .sngRange > ftnInchesToMapUnits(177) Then ' ARBITRARY
                            intDistanceError = Math.Round(0.5)
                        Else
                            intDistanceError = ftnRangeVectorVsWallError(tmcCurrentLocation, trvStartVectorPlusBotPoseOrient, boolEndPointModel, boolEndPointNearWall)
                            ' Weighted count: 3 for a close beam, 2 for a far beam whose end lies
                            ' near a wall, 0 otherwise. The total is divided by 3 below.
                            If intDistanceError >= sngOneDotFiveSigma Then
                                If boolEndPointNearWall Then intValidBeamCounter = intValidBeamCounter + 2
                            Else
                                intValidBeamCounter = intValidBeamCounter + 3
                            End If
                        End If

                        intDistanceErrorCumulativeSquared = intDistanceErrorCumulativeSquared + Math.Min(intDistanceError * intDistanceError, 50)
                    End With
                Next

                intValidBeamCounter = intValidBeamCounter \ 3
                ' Example with 64 beams: 30 close beams (90) plus 10 near-wall beams (20) give 110
                ' \ 3 = 36. That is more than 32, so the error is accepted; otherwise the result
                ' is sngOneDotFiveSigma.
                If intValidBeamCounter > intNumberOfBeams \ 2 Then
                    ftnScanToMapRMS_Error = Math.Min(Math.Sqrt(intDistanceErrorCumulativeSquared) / intNumberOfBeams, sngOneDotFiveSigma)
                    Exit Function
                End If
            End If
            ftnScanToMapRMS_Error = sngOneDotFiveSigma
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXECEPTION in ftnScanToMapRMS_Error")

            frmDebug.subWriteLogs(Color.Green, " Pose =  " & tbpPossiblePose.Location.X & ",  " & tbpPossiblePose.Location.Y & " at " & tbpPossiblePose.Orientation & " degrees")
            frmDebug.subWriteLogs(Color.Green, " intValidBeamCounter = " & intValidBeamCounter)
            frmDebug.subWriteLogs(Color.Green, " intDistanceError = " & intDistanceError)
            frmDebug.subWriteLogs(Color.Green, " intDistanceErrorCumulativeSquared = " & intDistanceErrorCumulativeSquared)
            frmDebug.subWriteLogs(Color.Green, " ftnScanToMapRMS_Error = " & sngTempRMS_Error)

            ftnScanToMapRMS_Error = sngOneDotFiveSigma
        End Try
    End Function

    ''' <summary>
    ''' Same weighting as the Kinect scorer, over every enabled ranger. Acceptance uses at least
    ''' half the rangers rather than more than half. Example: 4 rangers with 2 close beams (6) and 1
    ''' near-wall beam (2) give 8 \ 3 = 2 ≥ 2, so the error is accepted. A distance error of 182 or
    ''' more overflows the Short product and lands in the Catch.
    ''' </summary>
    Function ftnRangerToMapRMS_Error(tbpEstimatedPose As typeBotPose, ByRef intValidBeamCounter As Short, ByRef intNumberOfRangers As Short, boolEndPointModel As Boolean, trvRangerBeams() As typeRangeVector) As Single
        ' Assumes tbpEstimatedPose (X, Y) are in pixels, orientation==0 is Robot is pointing to Right and angles are clockwise
        ' sngSensorAngle = rangefinder angle puts "straight ahead" = 0 degrees
        ' Returns RMS (Root Mean Square) distance between the RangeFinder End Points and the Nearest Obstacle
        Dim intDistanceError As Short
        Dim boolEndPointNearWall As Boolean = False
        Dim trvStartVectorPlusBotPoseOrient As typeRangeVector
        Dim intRangeFinderCounter As Short
        Try
            If boolRangersAreEnabled Then
                ' This should only be called if boolRangersAreEnabled
                ' Rangers are off Center of Bot, Kinect is two feet in front of center
                ftnRangerToMapRMS_Error = 0
                intNumberOfRangers = 0
                boolEndPointNearWall = False
                intValidBeamCounter = 0
                For intRangeFinderCounter = 1 To intHighestEnabledRangerNumber
                    If trfRangeFinders(intRangeFinderCounter).boolEnable Then
                        intNumberOfRangers = intNumberOfRangers + 1
                        trvStartVectorPlusBotPoseOrient.sngRange = trvRangerBeams(intRangeFinderCounter).sngRange
                        trvStartVectorPlusBotPoseOrient.sngAngle = ftnConvertTo360(trvRangerBeams(intRangeFinderCounter).sngAngle + tbpEstimatedPose.Orientation)
                        intDistanceError = Math.Abs(ftnRangeVectorVsWallError(tbpEstimatedPose.Location, trvStartVectorPlusBotPoseOrient, boolEndPointModel, boolEndPointNearWall))
                        ftnRangerToMapRMS_Error = ftnRangerToMapRMS_Error + Math.Min(CShort(intDistanceError * intDistanceError), 50)
                        If boolEndPointNearWall And intDistanceError >= sngOneDotFiveSigma Then
                            intValidBeamCounter = intValidBeamCounter + 2
                        ElseIf intDistanceError < sngOneDotFiveSigma Then
                            intValidBeamCounter = intValidBeamCounter + 3
                        End If
                    End If
                Next
                intValidBeamCounter = intValidBeamCounter \ 3 ' Valid Counter is worth 3, non-valid is 2, invalid beam 2
                If intValidBeamCounter >= intNumberOfRangers \ 2 Then
                    ' The error is the root of the capped squared sum divided by the number of
                    ' enabled rangers, and never above sngOneDotFiveSigma.
                    ftnRangerToMapRMS_Error = Math.Min(Math.Sqrt(ftnRangerToMapRMS_Error) / intNumberOfRangers, sngOneDotFiveSigma)
                Else
                    ftnRangerToMapRMS_Error = sngOneDotFiveSigma
                End If
            Else
                ftnRangerToMapRMS_Error = sngOneDotFiveSigma
            End If
        Catch ex As Exception
            ftnRangerToMapRMS_Error = sngOneDotFiveSigma
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnRangerToMapRMS_Error")
        End Try
    End Function
    ''' <summary>
    ''' Grey means a navigation byte strictly between 32 and 128: 33 and 127 are grey, while 32 and
    ''' 128 are not.
    ''' </summary>
    Function ftnGreySpace(tmcLocation As typeMapCoordinate) As Boolean
        Dim tbyTempByte As Byte = byteNavigationMap(tmcLocation.X, tmcLocation.Y)
        ftnGreySpace = (tbyTempByte > 32 And tbyTempByte < 128)
    End Function

    ''' <summary>
    ''' Tiers only ever shrink the uncertainty. At or below sngExcellentMatch the caps are 10 inches
    ''' and 10 degrees; at or below sngGoodMatch, 12 and 12; under sngWeakMatch, 14 and 16. Any
    ''' worse error leaves it unchanged. Y is also capped by the new X. Example: an error of 0.30
    ''' turns an orientation uncertainty of 20 into 12.
    ''' </summary>
    Function ftnPoseUncertaintyFrom2DScan(tbpCurrentPose As typeBotPose, sngRMS_RangeError As Single) As typeBotPose
        ftnPoseUncertaintyFrom2DScan = tbpCurrentPose

        If sngRMS_RangeError <= sngExcellentMatch Then
            ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X = CShort(Math.Min(ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X, ftnInchesToMapUnits(10) / sngGridSize))
            ftnPoseUncertaintyFrom2DScan.LocationUncertainty.Y = Math.Min(ftnPoseUncertaintyFrom2DScan.LocationUncertainty.Y, ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X)
            ftnPoseUncertaintyFrom2DScan.OrientationUncertainty = Math.Min(ftnPoseUncertaintyFrom2DScan.OrientationUncertainty, 10)
        ElseIf sngRMS_RangeError <= sngGoodMatch Then
            ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X = CShort(Math.Min(ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X, ftnInchesToMapUnits(12) / sngGridSize))
            ftnPoseUncertaintyFrom2DScan.LocationUncertainty.Y = Math.Min(ftnPoseUncertaintyFrom2DScan.LocationUncertainty.Y, ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X)
            ftnPoseUncertaintyFrom2DScan.OrientationUncertainty = Math.Min(ftnPoseUncertaintyFrom2DScan.OrientationUncertainty, 12)
        ElseIf sngRMS_RangeError < modLocalize2Dscan.sngWeakMatch Then
            ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X = CShort(Math.Min(ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X, ftnInchesToMapUnits(14) / sngGridSize))
            ftnPoseUncertaintyFrom2DScan.LocationUncertainty.Y = Math.Min(ftnPoseUncertaintyFrom2DScan.LocationUncertainty.Y, ftnPoseUncertaintyFrom2DScan.LocationUncertainty.X)
            ftnPoseUncertaintyFrom2DScan.OrientationUncertainty = Math.Min(ftnPoseUncertaintyFrom2DScan.OrientationUncertainty, 16)
        End If
        ftnPoseUncertaintyFrom2DScan = ftnMinPoseUncertainty(ftnPoseUncertaintyFrom2DScan)
    End Function

    ''' <summary>
    ''' Returns True at the first pair of neighbouring sampled ranges that differ by more than
    ''' sngTwoInches. The default False is returned for a flat scan or on exception.
    ''' </summary>
    Function ftnNonFlatWall() As Boolean
        ' trvScanVectors(0 to 127)
        Try
            Dim sngScanVector(0 To 128) As Single, sngSlope(0 To 128) As Single
            Dim intStepSize, intOriginIndex As Short
            Dim intLowIndex, intHighIndex As Short

            ' Max(1, ...) keeps the step at 1 when intNumberOfBeams exceeds 128.
            intStepSize = Math.Max(1, 128 \ intNumberOfBeams)
            intOriginIndex = 2 * intStepSize
            For intLowIndex = 0 To 127 Step intStepSize
                sngScanVector(intLowIndex) = trvScanVectors(intLowIndex).sngRange
            Next
            ' Gaps at the start are filled from the right in order, index 3·step into 2·step, then
            ' into step, then into 0. A leading dropout up to three samples deep takes the first
            ' nonzero value after it.
            If sngScanVector(intOriginIndex) = 0 Then sngScanVector(intOriginIndex) = sngScanVector(3 * intStepSize)
            If sngScanVector(intStepSize) = 0 Then sngScanVector(intStepSize) = sngScanVector(intOriginIndex)
            If sngScanVector(0) = 0 Then sngScanVector(0) = sngScanVector(intStepSize)

            sngSlope(intStepSize) = sngScanVector(intStepSize) - sngScanVector(0)
            For intHighIndex = intOriginIndex To 127 Step intStepSize
                intLowIndex = intHighIndex - intStepSize
                ' A zero sample copies its left neighbour, so a dropout does not count as a range
                ' jump.
                If sngScanVector(intHighIndex) = 0 Then sngScanVector(intHighIndex) = sngScanVector(intLowIndex)
                sngSlope(intHighIndex) = sngScanVector(intHighIndex) - sngScanVector(intLowIndex)

                If Not sngScanVector(intHighIndex) = 0 And Not sngScanVector(intLowIndex) = 0 Then
                    If Math.Abs(sngScanVector(intHighIndex) - sngScanVector(intLowIndex)) > sngTwoInches Then
                        ' IF RangeVector values differ by more than 2 inches
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnNonFlatWall")
        End Try
    End Function
End Module
End Namespace
