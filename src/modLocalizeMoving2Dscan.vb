' Runs a background loop that corrects the robot's pose from 2D scans while it is moving, until
' boolShutDown is set. On each pass it takes a dead-reckoned pose and, if the move is still far
' from its target, widens that pose's uncertainty and passes it to the scan matcher. A match with
' correlation above 1 that is flagged valid is blended into the shared tbpStartingPose: its
' heading after a forward move, or its location after a turn. When the robot is idle, the loop
' flushes the accumulated debug text and resets its counters.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Namespace TorreRio
Public Module modLocalizeMoving2Dscan
    Public Class classLocalizeMoving2Dscan
        Public Sub subLocalizeWhileMoving2Dscan_Top()
            ' A runtime error in any statement is skipped, so the loop keeps running instead of
            ' ending the thread.
            On Error Resume Next

            Dim sngCorrelationFactor As Single
            Dim intNumberOfTimesLostWhileMoving As Short
            Dim intNumberOfTimesLocalizedWhileMoving As Short
            Dim boolValidLocation As Boolean
            Dim strDebugMessage As String
            Dim sngDistancePerIncrement As Single

            intNumberOfTimesLostWhileMoving = 0
            intNumberOfTimesLocalizedWhileMoving = 0
            boolValidLocation = False
            strDebugMessage = ""
            ' This is computed once, before the loop, as 5 inches in map units scaled by velocity
            ' over 50. At a velocity of 50 it equals 5 inches, and at 100 it equals 10 inches.
            sngDistancePerIncrement = modUtilities.ftnInchesToMapUnits(5) * sngBotLinearVelocity / 50.0!

            Dim tbpDRPose As typeBotPose
            Dim tbpScanPose As typeBotPose
            Do Until boolShutDown
                If boolKinectConnected Then
                    ' Scan matching is attempted only during an uncorrected move that is not
                    ' stopped or paused, and only while the starting pose's uncertainty factor is
                    ' below 400.
                    If boolBotIsMoving = True And boolEnableLocalizationWhileMoving = True _
                        And tmiMoveInfo.boolCourseCorrection = False And boolStop = False And boolPause = False _
                        And boolShutDown = False And modUtilities.ftnPoseUncertaintyFactor(tbpStartingPose) < 400 Then
                        'not sure whether this semaphore is working, waits while Kinect is writing to the shared array vectKinectPoints
                        'in the original application, the Kinect was using a ring buffer, set up in a different thread
                        'here, just reuse the evntVectorsAreFresh semaphore
                        evntVectorsAreFresh.WaitOne(1000)
                        tbpDRPose = modLocalizeDeadReckoning.ftnLocalizeUsingDeadReckoning(tbpBotPose, 0.0!, tbpTargetPoseGlobal)
                        ' Resetting the factor to zero means the acceptance test below can pass
                        ' only if a scan ran on this pass.
                        sngCorrelationFactor = 0.0!
                        If boolBotIsMoving = True And modLocalizeLost.ftnIAmLost(tbpDRPose) = False Then
                            If strTypeOfMove = "Fwd" Then
                                ' A forward move is scanned only while the dead-reckoned location
                                ' is more than one increment short of the target.
                                If modUtilities.ftnDistanceBetweenLocations(tbpTargetPoseGlobal.Location, tbpDRPose.Location) > sngDistancePerIncrement Then
                                    tbpDRPose.LocationUncertainty.X += sngDistancePerIncrement
                                    tbpDRPose.LocationUncertainty.Y += sngDistancePerIncrement
                                    ' This counts scan attempts, not failures, and each is logged
                                    ' in the debug text.
                                    intNumberOfTimesLostWhileMoving += 1
                                    tbpScanPose = modLocalize2Dscan.ftnLocalizeFrom2DScan_Top(tbpDRPose, tbpDRPose, True, boolValidLocation, sngCorrelationFactor)
                                End If
                            ElseIf strTypeOfMove = "Turn" Then
                                ' A turn is scanned only while the heading is still more than 10
                                ' degrees off target, and its orientation uncertainty grows by six
                                ' increments.
                                If Math.Abs(ftnAngleDifference(tbpDRPose.Orientation, tbpTargetPoseGlobal.Orientation)) > 10 Then
                                    tbpDRPose.OrientationUncertainty += sngDistancePerIncrement * 6
                                    intNumberOfTimesLostWhileMoving += 1
                                    tbpScanPose = modLocalize2Dscan.ftnLocalizeFrom2DScan_Top(tbpDRPose, tbpDRPose, True, boolValidLocation, sngCorrelationFactor)
                                End If

                            End If
                            If boolDebugLWM Then
                                ' The text accumulates across passes and is written out only when
                                ' the robot stops moving.
                                strDebugMessage = strDebugMessage & CStr(intNumberOfTimesLostWhileMoving) & ": " & "tbpDRPose = " & CStr(tbpDRPose.Location.X) & ", " & CStr(tbpDRPose.Location.Y) & " at " & CStr(tbpDRPose.Orientation) & " degrees." & vbCrLf
                                strDebugMessage = strDebugMessage & "  ScanPose =  " & CStr(tbpScanPose.Location.X) & ", " & CStr(tbpScanPose.Location.Y) & " at " & CStr(tbpScanPose.Orientation) & " degrees." & vbCrLf
                                strDebugMessage = strDebugMessage & "  sngCorrelationFactorBest =  " & CStr(sngCorrelationFactor) & ", boolValidLocation = " & CStr(boolValidLocation) & vbCrLf
                            End If
                        End If
                        If sngCorrelationFactor > 1.0! And boolValidLocation = True Then
                            If strTypeOfMove = "Fwd" And tbpScanPose.OrientationUncertainty < 13 Then
                                ' The heading is averaged as (scan + 2 × dead reckoning) / 3.
                                ' Outside 90 to 270 degrees, the values are first mapped to ±180
                                ' so headings near north average correctly. For example, scan 350
                                ' with dead reckoning 10 becomes (-10 + 10 + 10) / 3 ≈ 3.
                                If tbpDRPose.Orientation > 90 And tbpDRPose.Orientation < 270 Then
                                    tbpStartingPose.Orientation = ftnConvertTo360(Convert.ToInt16((tbpScanPose.Orientation + tbpDRPose.Orientation + tbpDRPose.Orientation) / 3))
                                Else
                                    tbpStartingPose.Orientation = ftnConvertTo360(Convert.ToInt16((ftnConvertTo180(tbpScanPose.Orientation) + ftnConvertTo180(tbpDRPose.Orientation) + ftnConvertTo180(tbpDRPose.Orientation)) / 3))
                                End If
                            ElseIf strTypeOfMove = "Turn" Then
                                ' Only the location is taken from the averaged pose; the
                                ' orientation of tbpStartingPose is left as it was.
                                tbpStartingPose.Location = ftnFindAvgPose(tbpStartingPose, tbpScanPose, 0).Location
                            End If
                            intNumberOfTimesLocalizedWhileMoving += 1
                        End If
                    Else
                        ' Idle path: the summary is logged only if at least one scan was attempted
                        ' during the move.
                        If boolDebugLWM And intNumberOfTimesLostWhileMoving > 0 Then
                            frmDebug.subWriteLogs(Color.Black, strDebugMessage)
                            frmDebug.subWriteLogs(Color.Black, "         2D Localized While Moving " & CStr(intNumberOfTimesLostWhileMoving) & " times.  Valid = " & CStr(intNumberOfTimesLocalizedWhileMoving) & " times.) ")
                        End If
                        intNumberOfTimesLostWhileMoving = 0
                        intNumberOfTimesLocalizedWhileMoving = 0
                        strDebugMessage = ""
                        ' Polls every 100 ms while idle, and every second while the Kinect is
                        ' disconnected.
                        Threading.Thread.Sleep(100)
                    End If
                Else
                    Threading.Thread.Sleep(1000)
                End If
            Loop
        End Sub

    End Class
End Module
End Namespace
