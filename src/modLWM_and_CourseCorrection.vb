' Runs a background loop that re-localizes the moving robot by matching scans against the map and
' uses good matches to correct the move in progress and the starting pose. The module-level
' subCourseCorrection_Top starts the class loop on a new thread only when
' boolCourseCorrectionRunning is False, and the loop clears that flag when it exits through
' shutdown or an exception. For Fwd and XY moves, each good scan can refine the starting
' orientation and reissue the move from a delay-corrected pose. For slow turns, a good scan
' averages the scanned location into the starting location. Counters and strDebug build up over
' one move, then are logged and reset once the bot stops.
Imports System.Threading

Namespace TorreRio
Public Module modLWM_and_CourseCorrection

    ''' <summary>
    ''' Shared by both loops below and by subCorrectStartingOrientation, which append to it during
    ''' one move; it is written to the log and cleared after each move.
    ''' </summary>
    Public strDebug As String = ""

    ''' <summary>
    ''' True while classCourseCorrection's loop runs.
    ''' </summary>
    Private boolCourseCorrectionRunning As Boolean = False
    ''' <summary>
    ''' One instance serves every thread started below, so its intStartPoseCorrection field is
    ''' shared by each restart of the loop.
    ''' </summary>
    Private clsCourseCorrection As New classCourseCorrection

    ''' <summary>
    ''' Called on the scanner thread after every scan (classGetScanVectors.evntVectorsReceived). The
    ''' correction itself is classCourseCorrection's loop on its own thread, started by
    ''' subStartThreads, which takes its scans through evntVectorsAreFresh. A scan that finds the
    ''' loop ended (an exception) starts it again; it ends at boolShutDown.
    ''' </summary>
    Public Sub subCourseCorrection_Top()
        ' The flag is set here, before Start, so a scan that arrives before the new thread begins
        ' running does not launch a second one.
        If Not boolCourseCorrectionRunning And Not boolShutDown Then
            boolCourseCorrectionRunning = True
            Dim thrCourseCorrection As New Thread(AddressOf clsCourseCorrection.subCourseCorrection_Top)
            ' A background thread does not keep the process alive when the application exits.
            thrCourseCorrection.IsBackground = True
            thrCourseCorrection.Start()
        End If
    End Sub

    Public Class classCourseCorrection

        ''' <summary>
        ''' A field rather than a local because both the turn branch and
        ''' subCorrectStartingOrientation count into it; it is reset with the other counters after
        ''' each move.
        ''' </summary>
        Private intStartPoseCorrection As Int16 = 0

        '*********************************************************************************
        '*********************************************************************************
        '****** Top Scanner Course Correction ********************************************
        '*********************************************************************************
        Public Sub subCourseCorrection_Top()

            ' Stays True until the outer loop is left, after which the End Try path clears it so
            ' the next scan notification can restart the loop.
            boolCourseCorrectionRunning = True
            Try
                Dim tbpScanPose As typeBotPose
                Dim tbpDeadReckoningPose As typeBotPose
                Dim timeScanStarted As Date
                Dim sngDistanceTraveledBeforeScanStarted As Single
                Dim sngScanTime As Single
                Dim sngLinearOffsetError As Single
                Dim strNewMove As String

                Dim timeDiff As TimeSpan
                Dim timeScanFinished As Date

                Dim intLWM_Counter As Int16 = 0
                Dim intCourseCorrection_Counter As Int16 = 0

                ' Declared outside the loops, so in a pass that takes no scan the checks below see
                ' the result of the last scan taken.
                Dim boolValidScanMatch As Boolean = False

                '*****************************************************************
                While boolShutDown = False
                    Dim sngDistanceBeforeCorrectingMovement As Single

                    ' Correction runs only for real movement with the scanner on, at least one of
                    ' the two features enabled, no stop or pause, RBPF off, and a starting-pose
                    ' uncertainty factor under 400; otherwise the loop rechecks every second.
                    If boolSimulatedMovement = False And ftnScannerEnabled() And (boolEnableMidCourseCorrection Or boolEnableLocalizationWhileMoving) And boolStop = False And boolEnableRBPF = False _
                                   And boolPause = False And ftnPoseUncertaintyFactor(tbpStartingPose) < 400 Then
                        ' The threshold scales with velocity: at 50 it equals sngFifteenInches, at
                        ' 25 half that. It is computed once before the moving loop, so a speed
                        ' change during the move does not alter it.
                        sngDistanceBeforeCorrectingMovement = sngFifteenInches * sngBotLinearVelocity / 50.0F
                        While boolBotIsMoving = True
                            Dim sngCalcError As Single

                            ' Reset on every pass so that an error from a previous scan is not
                            ' reused by the good-match tests in this pass.
                            sngCalcError = sngOneDotFiveSigma

                            If strTypeOfMove = "Fwd" Or strTypeOfMove = "XY" Then
                                ' intScannerDelay is the value set by ftnURGInitializeTop after a
                                ' successful scanner start.
                                tbpDeadReckoningPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, intScannerDelay, timeMoveCommandSent, tbpStartingPose, tbpTargetPoseGlobal, strTypeOfMove, True)
                                If ftnDistanceBetweenLocations(tbpTargetPoseGlobal.Location, tbpDeadReckoningPose.Location) > sngDistanceBeforeCorrectingMovement Then
                                    If boolDebugLWM = True Then
                                        strDebug = strDebug & " ===============  " & intLWM_Counter & " ===============  " & vbNewLine
                                        strDebug = strDebug & ftnElapsedTime(timeMoveCommandSent) & "  Course Correction pre localize :  " & vbNewLine
                                    End If
                                    ' Widens the uncertainty handed to ftnLocalizeFrom2DScan_Top
                                    ' to ten inches, with 15 degrees of heading for XY moves and
                                    ' 10 degrees for Fwd moves.
                                    tbpDeadReckoningPose.LocationUncertainty.X = CShort(sngTenInchesGrid)
                                    tbpDeadReckoningPose.LocationUncertainty.Y = CShort(sngTenInchesGrid)
                                    If strTypeOfMove = "XY" Then
                                        tbpDeadReckoningPose.OrientationUncertainty = 15
                                    Else
                                        tbpDeadReckoningPose.OrientationUncertainty = 10
                                    End If

                                    intLWM_Counter += 1
                                    timeScanStarted = Now
                                    tbpScanPose = ftnLocalizeFrom2DScan_Top(tbpDeadReckoningPose, tbpDeadReckoningPose, True, boolValidScanMatch, sngCalcError)

                                    If boolDebugLWM = True Then
                                        strDebug = strDebug & ftnElapsedTime(timeMoveCommandSent) & "  Course Correction post localize:  " & vbNewLine
                                        strDebug = strDebug & "  tbpDRPose = " & CInt(tbpDeadReckoningPose.Location.X) & ", " & CInt(tbpDeadReckoningPose.Location.Y) & " at " & CInt(tbpDeadReckoningPose.Orientation) & " degrees." & vbNewLine
                                        strDebug = strDebug & "  ScanPose =  " & CInt(tbpScanPose.Location.X) & ", " & CInt(tbpScanPose.Location.Y) & " at " & CInt(tbpScanPose.Orientation) & " degrees." & vbNewLine
                                        strDebug = strDebug & "  sngRMS__Error =  " & sngCalcError & ", boolValidLocation = " & boolValidScanMatch & vbNewLine
                                    End If
                                End If

                                ' Orientation is refined only on a valid match under sngGoodMatch;
                                ' subCorrectStartingOrientation then acts only for Fwd moves.
                                If sngCalcError < sngGoodMatch And boolValidScanMatch Then
                                    If boolEnableLocalizationWhileMoving Then
                                        subCorrectStartingOrientation(tbpScanPose)
                                    End If
                                End If

                                ' A mid-course correction needs the bot still moving, a valid good
                                ' match, the feature enabled, and more than ten inches remaining
                                ' to both the target and the start, so no move is reissued near
                                ' either end.
                                If boolBotIsMoving = True Then
                                    If boolValidScanMatch = True Then
                                        If sngCalcError < sngGoodMatch Then
                                            If boolEnableMidCourseCorrection = True Then
                                                If ftnDistanceBetweenLocations(tbpTargetPoseGlobal.Location, tbpDeadReckoningPose.Location) > sngTenInches Then
                                                    If ftnDistanceBetweenLocations(tbpStartingPose.Location, tbpDeadReckoningPose.Location) > sngTenInches Then
                                                        ' The priority is raised while the correction is
                                                        ' timed and issued, and restored to Normal
                                                        ' afterward.
                                                        Thread.CurrentThread.Priority = ThreadPriority.Highest

                                                        timeScanFinished = Now
                                                        timeDiff = timeScanFinished.Subtract(timeScanStarted)
                                                        ' Worked example: a 700 ms scan with
                                                        ' sngStartOfMoveDelay of 100 gives (700 - 100) *
                                                        ' 0.001 = 0.6 s. Adding 0.2 gives 0.8 s, which at
                                                        ' velocity 30 is 24 cm before conversion to map
                                                        ' units.
                                                        sngScanTime = Convert.ToSingle(timeDiff.TotalMilliseconds().ToString)
                                                        sngScanTime = (sngScanTime - sngStartOfMoveDelay) * 0.001
                                                        sngDistanceTraveledBeforeScanStarted = (sngScanTime + 0.2) * sngBotLinearVelocity

                                                        sngLinearOffsetError = ftnCmToMapUnits(sngDistanceTraveledBeforeScanStarted)

                                                        ' Only Location is replaced, so the uncertainties
                                                        ' set before the scan carry into the reissued move.
                                                        tbpDeadReckoningPose.Location = ftnLocationFromEstimatedPose(tbpScanPose, 0, sngLinearOffsetError)

                                                        If boolDebugLWM = True Then
                                                            strDebug = strDebug & "  tbpDRPose corrected for delay = " & CInt(tbpDeadReckoningPose.Location.X) & ", " & CInt(tbpDeadReckoningPose.Location.Y) & " at " & CInt(tbpDeadReckoningPose.Orientation) & " degrees." & vbNewLine
                                                        End If

                                                        ' A "Turn" result issues nothing and lets the
                                                        ' current move continue; any other result is
                                                        ' counted, and only "Fwd", "XY" and "Stop" issue a
                                                        ' command.
                                                        strNewMove = ftnTypeOfMove(tbpDeadReckoningPose, tbpTargetPoseGlobal)

                                                        If strNewMove <> "Turn" Then
                                                            intCourseCorrection_Counter += 1
                                                            If boolDebugLWM = True Then
                                                                strDebug = strDebug & "  ##############  Course Correction   " & vbNewLine
                                                            End If

                                                            ' Added on top of the earlier settings: ten inches
                                                            ' grid becomes twelve, and heading uncertainty goes
                                                            ' from 15 to 20 for XY moves or from 10 to 15 for
                                                            ' Fwd moves.
                                                            tbpDeadReckoningPose.LocationUncertainty.X = tbpDeadReckoningPose.LocationUncertainty.X + sngTwoInchesGrid
                                                            tbpDeadReckoningPose.LocationUncertainty.Y = tbpDeadReckoningPose.LocationUncertainty.Y + sngTwoInchesGrid
                                                            tbpDeadReckoningPose.OrientationUncertainty = CShort(tbpDeadReckoningPose.OrientationUncertainty + 5)
                                                            Select Case strNewMove
                                                                Case "Fwd"
                                                                    tbpBotPose = ftnBotFwd(tbpDeadReckoningPose, tbpTargetPoseGlobal)
                                                                Case "XY"
                                                                    tbpBotPose = ftnBotXY(tbpDeadReckoningPose, tbpTargetPoseGlobal)
                                                                Case "Stop"
                                                                    ' Dead-reckons to the current pose with zero scanner
                                                                    ' delay before issuing the stop from the corrected
                                                                    ' pose.
                                                                    tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, timeMoveCommandSent, tbpStartingPose, tbpBotPose, strTypeOfMove, True)
                                                                    tbpBotPose = ftnBotStop(tbpDeadReckoningPose, tbpTargetPoseGlobal)
                                                            End Select
                                                        End If
                                                        Thread.CurrentThread.Priority = ThreadPriority.Normal
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            ElseIf strTypeOfMove = "Turn" And sngBotAngularVelocity <= 25.0F Then
                                If boolEnableLocalizationWhileMoving Then
                                    tbpDeadReckoningPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, intScannerDelay, timeMoveCommandSent, tbpStartingPose, tbpTargetPoseGlobal, strTypeOfMove, True)
                                    If Math.Abs(ftnAngleDifference(tbpDeadReckoningPose.Orientation, tbpTargetPoseGlobal.Orientation)) > 10 Then
                                        tbpDeadReckoningPose.OrientationUncertainty = CShort(tbpDeadReckoningPose.OrientationUncertainty + 15)
                                        tbpScanPose = ftnLocalizeFrom2DScan_Top(tbpDeadReckoningPose, tbpDeadReckoningPose, True, boolValidScanMatch, sngCalcError)
                                        If sngCalcError < sngGoodMatch Then
                                            ' Only the starting Location changes, not its
                                            ' Orientation; acceptance here rests on sngCalcError
                                            ' alone.
                                            tbpStartingPose.Location = ftnFindAvgPose(tbpStartingPose, tbpScanPose, 0).Location
                                            intStartPoseCorrection += 1
                                            If boolDebugLWM = True Then
                                                strDebug = strDebug & "  ##############  Start Location Corrected to " & CInt(tbpStartingPose.Location.X) & ", " & CInt(tbpStartingPose.Location.Y) & vbNewLine
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End While
                        ' The per-move summary is written only when at least one scan ran during
                        ' the move and debug logging is on.
                        If boolEnableMidCourseCorrection Or boolEnableLocalizationWhileMoving Then
                            If intLWM_Counter > 0 Then
                                If boolDebugLWM = True Then
                                    frmDebug.subWriteLogs(Color.Black, strDebug)
                                    frmDebug.subWriteLogs(Color.Black, "         2D Localized While Moving " & CStr(intLWM_Counter) & " times.  Course corrections = " & CStr(intCourseCorrection_Counter) & " times. Starting Pose corrections = " & CStr(intStartPoseCorrection) & " times. ")
                                End If
                            End If
                        End If
                        ' The per-move counters and text are reset here, then the loop waits 200
                        ' ms before checking for the next move.
                        intLWM_Counter = 0
                        intCourseCorrection_Counter = 0
                        intStartPoseCorrection = 0
                        strDebug = ""
                        System.Threading.Thread.Sleep(200)
                    Else
                        Thread.Sleep(1000)
                    End If
                End While

            Catch ex As Exception
                ' The Try encloses the outer loop, so any exception ends course correction until
                ' the next scan starts it again (modLWM_and_CourseCorrection.subCourseCorrection_Top).
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subCourseCorrection_Top")
            End Try
            ' Clearing the flag lets the next scan notification start a new thread.
            boolCourseCorrectionRunning = False
        End Sub

        ''' <summary>
        ''' Blends the scan heading into the starting heading at one part in three, only for Fwd
        ''' moves. For example, an estimate of 100 with a start of 110 gives 320 * 0.33333, about
        ''' 106.7. Headings near 0/360 take the second branch.
        ''' </summary>
        Public Sub subCorrectStartingOrientation(ByVal tbpEstimatedPose As typeBotPose)

            Try

                If strTypeOfMove = "Fwd" Then
                    If tbpEstimatedPose.Orientation > 90 And tbpEstimatedPose.Orientation < 270 Then
                        tbpStartingPose.Orientation = ftnConvertTo360(Convert.ToInt16(tbpEstimatedPose.Orientation + tbpStartingPose.Orientation + tbpStartingPose.Orientation) * 0.33333)
                    Else
                        ' convert to 180 degree system to avoid averaging problem
                        tbpStartingPose.Orientation = ftnConvertTo360(Convert.ToInt16(ftnConvertTo180(tbpEstimatedPose.Orientation) + ftnConvertTo180(tbpStartingPose.Orientation) + ftnConvertTo180(tbpStartingPose.Orientation)) \ 3)
                    End If
                    If boolDebugLWM = True Then
                        strDebug = strDebug & "  ##############  Start Orientation Corrected to " & CInt(tbpStartingPose.Orientation) & " degrees." & vbNewLine
                    End If
                    intStartPoseCorrection += 1
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subCorrectStartingOrientation")
            End Try
        End Sub

        '*********************************************************************************
        '*********************************************************************************
        '****** END - Top Scanner Course Correction **************************************
        '*********************************************************************************

    End Class

End Module
End Namespace
