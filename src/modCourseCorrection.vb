' Runs a background loop that, while the bot moves, compares a dead-reckoned pose with a 2D scan
' localization and uses good matches to adjust the move's starting pose or to reissue the drive
' command toward tbpTargetPoseGlobal. The outer loop sleeps for a second at a time until a
' non-simulated move is possible with the sensor connected and a correction feature enabled; it
' then polls continuously while boolBotIsMoving is True. Pose, target, move type and start time
' are shared globals that the driving code also reads and writes, so the temporary swaps below
' must be restored in order. Per-move counters and the strDebug buffer are logged and cleared
' after each move.
Imports System.Threading

Namespace TorreRio
Public Module modCourseCorrection

    ''' <summary>
    ''' Debug text built up over one move by both methods below when boolDebugLWM is set; it is
    ''' written to the debug log and emptied once the move ends.
    ''' </summary>
    Public strDebug As String = ""

    Public Class classCourseCorrection
        ''' <summary>
        ''' Counts starting-pose corrections from both the Turn branch and
        ''' subCorrectStartingOrientation during one move; reset to 0 after each move.
        ''' </summary>
        Private intStartPoseCorrection As Int16 = 0

        '====================================================================================================================
        Sub subCourseCorrection_Top()
            ' The exception handler sits outside the outer While, so any exception logs once and
            ' ends the loop; course correction stays off unless this method is called again.
            Try

                Dim intCound As Int16
                Dim intCoundCorrections As Int16

                intCound = 0
                intCoundCorrections = 0
                Dim boolValidLocation As Boolean = False

                Dim sngRMS__Error As Single
                Dim tbpPossibleActualPose As typeBotPose
                Dim tbpScanPose As typeBotPose
                Dim timeScanLocalizationStart As Date

                While boolShutDown = False
                    ' ftnPoseUncertaintyFactor(tbpStartingPose) must be below 400, so corrections
                    ' are tried only when the move began from a pose under that uncertainty;
                    ' otherwise the Else branch sleeps.
                    If boolSimulatedMovement = False And boolKinectConnected = True And _
                       (boolEnableMidCourseCorrection = True Or boolEnableLocalizationWhileMoving = True) And _
                       boolStop = False And boolPause = False And ftnPoseUncertaintyFactor(tbpStartingPose) < 400 Then

                        ' The gap required between the pose and the target grows with linear
                        ' velocity: at a velocity of 50 it equals sngFifteenInches, and at 100 it
                        ' doubles. It is computed once per outer pass, before the inner loop
                        ' starts.
                        Dim sngMinDistanceForLocalization = (sngFifteenInches * sngBotLinearVelocity / 50)
                        Dim sngMinCorrectingDistance = sngTenInches / sngGridSize
                        While boolBotIsMoving = True
                            ' Reset before every pass, so a pass that skips the scan brings this
                            ' value, not the previous scan's error, into the 0.35 checks below;
                            ' boolValidLocation and tbpScanPose are not reset and keep their last
                            ' values.
                            sngRMS__Error = sngOneDotFiveSigma
                            If strTypeOfMove = "Fwd" Or strTypeOfMove = "XY" Then
                                'Possible Actual Pose
                                tbpPossibleActualPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, tbpTargetPoseGlobal)
                                '
                                If ftnDistanceBetweenLocations(tbpTargetPoseGlobal.Location, tbpPossibleActualPose.Location) > sngMinDistanceForLocalization Then
                                    ' Is enough distance for localization
                                    '
                                    If boolDebugLWM Then strDebug &= " ===============  " & intCound & " ===============  " & vbNewLine
                                    If boolDebugLWM Then strDebug &= " Elapsed Time - Course Correction pre localize :  " & ftnElapsedTime() & vbNewLine
                                    ' 
                                    tbpPossibleActualPose.LocationUncertainty.X = sngMinCorrectingDistance
                                    tbpPossibleActualPose.LocationUncertainty.Y = sngMinCorrectingDistance
                                    If strTypeOfMove = "XY" Then
                                        tbpPossibleActualPose.OrientationUncertainty = 15
                                    Else
                                        tbpPossibleActualPose.OrientationUncertainty = 10
                                    End If
                                    '
                                    intCound += 1
                                    ' Captured just before the scan so the delay compensation
                                    ' below can dead-reckon forward from the moment the scan
                                    ' started.
                                    timeScanLocalizationStart = Date.Now
                                    ' The same dead-reckoned pose is passed as both pose
                                    ' arguments; boolValidLocation and sngRMS__Error are read
                                    ' after this call to decide whether the scan pose is used.
                                    tbpScanPose = ftnLocalizeFrom2DScan_Top(tbpPossibleActualPose, tbpPossibleActualPose, True, boolValidLocation, sngRMS__Error)
                                    '
                                    If boolDebugLWM Then
                                        strDebug &= " Elapsed Time - Course Correction post localize:  " & ftnElapsedTime() & vbNewLine
                                        strDebug &= "  tbpDRPose = " & CInt(tbpPossibleActualPose.Location.X) & ", " & CInt(tbpPossibleActualPose.Location.Y) & " at " & CInt(tbpPossibleActualPose.Orientation) & " degrees." & vbNewLine
                                        strDebug &= "  ScanPose =  " & CInt(tbpScanPose.Location.X) & ", " & CInt(tbpScanPose.Location.Y) & " at " & CInt(tbpScanPose.Orientation) & " degrees." & vbNewLine
                                        strDebug &= "  sngRMS__Error =  " & sngRMS__Error & ", boolValidLocation = " & boolValidLocation & vbNewLine
                                    End If
                                    '
                                End If
                                ' Correcting Starting Location
                                If sngRMS__Error < 0.35F And boolValidLocation = True And boolEnableLocalizationWhileMoving = True Then
                                    ' Adjusts only the starting orientation, and only for Fwd
                                    ' moves.
                                    subCorrectStartingOrientation(tbpScanPose)
                                End If
                                '
                                ' Course Correction
                                If boolBotIsMoving = True And boolValidLocation = True Then
                                    ' A correction needs a low RMS error and a dead-reckoned pose
                                    ' more than ten inches from both the target and the start, so
                                    ' no new command goes out just after starting or just before
                                    ' arriving.
                                    If sngRMS__Error < 0.35F And boolEnableMidCourseCorrection = True And _
                                       ftnDistanceBetweenLocations(tbpTargetPoseGlobal.Location, tbpPossibleActualPose.Location) > sngTenInches And _
                                       ftnDistanceBetweenLocations(tbpStartingPose.Location, tbpPossibleActualPose.Location) > sngTenInches Then
                                        '
                                        Dim timeMoveCommandSentSave As Date = timeMoveCommandSent
                                        ' tbpStartingPose and timeMoveCommandSent are shared with
                                        ' the driving code; they are saved here and put back right
                                        ' after the one dead-reckoning call, so the running move
                                        ' keeps its own reference.
                                        Dim tbpStartingPoseSave As typeBotPose = tbpStartingPose
                                        'Temporarily change the near pose that will be used for DR localization
                                        Thread.CurrentThread.Priority = ThreadPriority.Highest
                                        timeMoveCommandSent = timeScanLocalizationStart
                                        tbpStartingPose = tbpScanPose
                                        ' Dead-reckons from the scan pose, with the start time set
                                        ' to when the scan began, turning the scan result into an
                                        ' estimate of where the bot is now.
                                        tbpPossibleActualPose = ftnLocalizeUsingDeadReckoning(tbpScanPose, -0.5, tbpTargetPoseGlobal)
                                        tbpStartingPose = tbpStartingPoseSave
                                        timeMoveCommandSent = timeMoveCommandSentSave
                                        '
                                        If boolDebugLWM Then
                                            strDebug &= "  tbpDRPose corrected for delay = " & CInt(tbpPossibleActualPose.Location.X) & ", " & CInt(tbpPossibleActualPose.Location.Y) & " at " & CInt(tbpPossibleActualPose.Orientation) & " degrees." & vbNewLine
                                        End If
                                        '
                                        Dim strTypeOfMoveCorrectPose = ftnTypeOfMove(tbpPossibleActualPose, tbpTargetPoseGlobal)
                                        ' If the corrected pose now calls for a turn, no command
                                        ' is issued and the current move continues; only Fwd, XY
                                        ' and Stop results reissue a command and count as
                                        ' corrections.
                                        If strTypeOfMoveCorrectPose <> "Turn" Then
                                            intCoundCorrections += 1
                                            If boolDebugLWM Then strDebug &= "  ##############  Course Correction   " & vbNewLine
                                            ' The corrected pose gets wider uncertainty, two
                                            ' inches per axis scaled by sngGridSize plus 5
                                            ' degrees, before the reissued move turns it into the
                                            ' new tbpBotPose.
                                            tbpPossibleActualPose.LocationUncertainty.X += (sngTwoInches / sngGridSize)
                                            tbpPossibleActualPose.LocationUncertainty.Y += (sngTwoInches / sngGridSize)
                                            tbpPossibleActualPose.OrientationUncertainty += 5
                                            Select Case strTypeOfMoveCorrectPose
                                                Case "Fwd"
                                                    tbpBotPose = ftnBotFwd(tbpPossibleActualPose, tbpTargetPoseGlobal)
                                                Case "XY"
                                                    tbpBotPose = ftnBotXY(tbpPossibleActualPose, tbpTargetPoseGlobal)
                                                Case "Stop"
                                                    ' Stop first dead-reckons tbpBotPose up to the
                                                    ' present, then calls ftnBotStop with the
                                                    ' scan-corrected pose.
                                                    tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, tbpBotPose)
                                                    tbpBotPose = ftnBotStop(tbpPossibleActualPose)
                                            End Select
                                        End If

                                        ' Priority goes back to Normal at the end of the same
                                        ' block that raised it.
                                        Thread.CurrentThread.Priority = ThreadPriority.Normal
                                    End If
                                End If

                            ElseIf strTypeOfMove = "Turn" And sngBotAngularVelocity <= 25 And boolEnableLocalizationWhileMoving = True Then
                                ' Turns are scanned only while angular velocity is 25 or less and
                                ' localization while moving is on, and only while more than 10
                                ' degrees of the turn remain, per the check below.
                                tbpPossibleActualPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0.0, tbpTargetPoseGlobal)
                                If Math.Abs(ftnAngleDifference(tbpPossibleActualPose.Orientation, tbpTargetPoseGlobal.Orientation)) > 10 Then
                                    '
                                    tbpPossibleActualPose.OrientationUncertainty += 15
                                    tbpScanPose = ftnLocalizeFrom2DScan_Top(tbpPossibleActualPose, tbpPossibleActualPose, True, boolValidLocation, sngRMS__Error)
                                    If sngRMS__Error < 0.35F Then
                                        ' Only the location is averaged into tbpStartingPose; the
                                        ' starting orientation stays as it was in this branch.
                                        tbpStartingPose.Location = ftnFindAvgPose(tbpStartingPose, tbpScanPose).Location
                                        intStartPoseCorrection += 1
                                        If boolDebugLWM Then strDebug &= "  ##############  Start Location Corrected to " & CInt(tbpStartingPose.Location.X) & ", " & CInt(tbpStartingPose.Location.Y) & vbNewLine
                                    End If
                                End If
                            End If
                        End While

                        ' The summary is logged only if at least one scan ran during the move.
                        If (boolEnableMidCourseCorrection Or boolEnableLocalizationWhileMoving) And intCound > 0 Then
                            If boolDebugLWM Then
                                frmDebug.subWriteLogs(Color.Black, strDebug)
                                frmDebug.subWriteLogs(Color.Black, "         2D Localized While Moving " & intCound & " times.  Course corrections = " & intCoundCorrections & " times. Starting Pose corrections = " & intStartPoseCorrection & " times. ")
                            End If
                        End If

                        ' Counters and the debug buffer are cleared after each move, so the next
                        ' move's summary starts from zero.
                        intCound = 0
                        intCoundCorrections = 0
                        intStartPoseCorrection = 0
                        strDebug = ""
                    Else
                        ' While any entry condition fails, the loop checks again once per second.
                        Thread.Sleep(1000)
                    End If

                End While
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subCourseCorrection_Top")
            End Try
        End Sub

        '====================================================================
        Sub subCorrectStartingOrientation(ByVal tbpEstimatedPose As typeBotPose)
            Try
                ' Blends the scan orientation into tbpStartingPose, weighting it one third against
                ' two thirds for the current start orientation; nothing happens for move types
                ' other than Fwd.
                If strTypeOfMove = "Fwd" Then
                    ' Estimates strictly between 90 and 270 degrees are averaged on the 0 to 360
                    ' scale; other values pass through ftnConvertTo180 first. Example: an estimate
                    ' of 120 with a start of 150 gives CShort(270) + 150 = 420, times 0.33333 is
                    ' about 140.
                    If tbpEstimatedPose.Orientation > 90 And tbpEstimatedPose.Orientation < 270 Then
                        tbpStartingPose.Orientation = ftnConvertTo360(((CShort(tbpEstimatedPose.Orientation + tbpStartingPose.Orientation)) + tbpStartingPose.Orientation) * 0.33333)
                    Else
                        ' The \ operator is integer division, so this branch yields whole degrees
                        ' before ftnConvertTo360.
                        tbpStartingPose.Orientation = ftnConvertTo360((((ftnConvertTo180(tbpEstimatedPose.Orientation) + ftnConvertTo180(tbpStartingPose.Orientation)) + ftnConvertTo180(tbpStartingPose.Orientation)) \ 3))
                    End If
                    If boolDebugLWM Then strDebug &= "  ##############  Start Orientation Corrected to " & CInt(tbpStartingPose.Orientation) & " degrees." & vbNewLine
                    intStartPoseCorrection += 1
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subCorrectStartingOrientation")
            End Try
        End Sub

    End Class
    '
End Module
End Namespace
