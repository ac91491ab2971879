' Runs a background loop that localizes the robot from camera landmark recognitions while it is
' moving. The Top routine polls the recognizer and hands each recognized-object string to
' subVisualLocalizeWhileMoving. That routine decodes the string, looks up the landmark and, for
' forward moves, triangulates a pose with the law of sines and checks it against dead reckoning.
' Results reach the rest of the program through shared variables such as tbpStartingPose rather
' than through return values. The class fields carry per-move counters and a smoothed heading
' between frames, and these are reset whenever the robot is not moving.
Option Strict Off
Option Explicit On
Imports System.Threading

Namespace TorreRio
Module modLocalizeMovingVisual

    Public Class classLocalizeMovingVisual
        ''' <summary>
        ''' Frames handed to localization during the current move; cleared each time the idle branch
        ''' of the Top loop runs.
        ''' </summary>
        Private intLocalizationsWhileMoving As Short = 0
        Private intValidLocalizationsWhileMoving As Short = 0
        ''' <summary>
        ''' Running forward heading, reseeded from tbpStartingPose while idle and blended 3:1 with
        ''' each valid triangulated heading.
        ''' </summary>
        Private sngFwdOrientation As Single
        ''' <summary>
        ''' Location blended during turns, kept between frames so later estimates average against
        ''' it.
        ''' </summary>
        Private dblTurnPoseX As Double
        Private dblTurnPoseY As Double

        Public Sub subLocalizeWhileMovingVisual_Top()

            ' With Resume Next, a failing recognizer or localization call just continues to the
            ' next line, so the loop keeps running.
            On Error Resume Next

            Dim strImageRecognized As String

            ' A frame is requested before the loop so the first ftnGetNextObject has one to
            ' return.
            Call subStartImageRecognition()

            Do Until boolShutDown

                If ftnVisualRecognizerEnabled() Then

                    If boolBotIsMoving And ftnVisualRecognizerEnabled() And boolEnableLocalizationWhileMoving And Not boolStop Then

                        strImageRecognized = ftnGetNextObject()

                        ' A new frame is only requested after a result containing "object", so
                        ' each request is paired with one localization attempt.
                        If InStr(strImageRecognized, "object") <> 0 Then

                            subVisualLocalizeWhileMoving(tbpStartingPose, strImageRecognized)

                            ' start next frame taking whether robot is moving or not
                            Call subStartImageRecognition()

                            intLocalizationsWhileMoving = intLocalizationsWhileMoving + 1
                        End If

                    Else

                        ' The summary is logged once per forward move, on the first idle pass
                        ' after frames were processed, and the counts are then zeroed.
                        If (intLocalizationsWhileMoving > 0 And strTypeOfMove = "Fwd" And boolDebugLWM) Then
                            frmDebug.subWriteLogs(Color.Black, "        (Localized While Moving " & intLocalizationsWhileMoving & " times.  Valid Results " & intValidLocalizationsWhileMoving & " times.) ")
                        End If
                        intLocalizationsWhileMoving = 0
                        intValidLocalizationsWhileMoving = 0

                        Thread.Sleep(100)
                        ' Seeding from the starting pose while idle means the 3:1 blend in the
                        ' next forward move starts from the heading that move began with.
                        sngFwdOrientation = tbpStartingPose.Orientation
                    End If

                Else
                    ' Polls more slowly while the recognizer is disabled.
                    Thread.Sleep(1000)
                End If

            Loop

        End Sub

        Private Sub subVisualLocalizeWhileMoving(ByVal tbpStartingPose As typeBotPose, ByVal strTxtRecv As String)


            Dim boolValidLocation As Boolean = False

            On Error Resume Next


            Dim tirLandMark As typeImageRecognized
            Dim tlmLandMark As typeLandMark

            tirLandMark = modLocalizeVisualLMs.ftnDecodeRecognitionString(strTxtRecv)

            tlmLandMark = ftnGetLandMarkDetails(tirLandMark.Name, tirLandMark.intNumber)

            If strTypeOfMove = "Turn" And boolBotIsMoving Then

            ElseIf strTypeOfMove = "Fwd" And boolBotIsMoving Then
                ' Only the validity flag is used here; the heading correction happens inside
                ' through tbpStartingPose, which is not declared in this class.
                Call ftnFindPoseWhileMovingFwd(tbpStartingPose, tlmLandMark, tirLandMark, boolValidLocation)

            End If

            If boolValidLocation Then
                intValidLocalizationsWhileMoving = intValidLocalizationsWhileMoving + 1
            End If




        End Sub

        Private Function ftnFindPoseWhileMovingFwd(ByVal tbpPose As typeBotPose, ByVal tlmLandMark As typeLandMark, ByVal tirLandMark As typeImageRecognized, ByRef boolValidLocation As Boolean) As typeBotPose

            On Error Resume Next

            Dim intLastAngleToBearing As Int16
            Dim tbpDeadReckoning As typeBotPose
            Dim tbpFound As typeBotPose
            Dim sngDistBotToCornerInTicks As Single
            Dim sngAngleToTheWall As Single
            Dim sngAngleBotCornerCornerBot As Single
            Dim sngDistZeroToDeadReckoningInTicks As Single

            intLastAngleToBearing = tbpStartingPose.Orientation
            tbpFound = tbpStartingPose  'remembers the start pose 
            boolValidLocation = False

            Dim distance_dead_reckon_travel As Single   ' distnace in inches from dead reckoning from start to end

            ' Dead-reckoning estimate, returned whenever the landmark fix is rejected.
            tbpDeadReckoning = ftnLocalizeUsingDeadReckoning(tbpPose, 0.9F, tbpTargetPoseGlobal)
            distance_dead_reckon_travel = ftnDistanceBetweenLocations(tbpStartingPose.Location, tlmLandMark.LandMarkLocation)


            ' Fixes are rejected when the landmark is within 15 inches or the start-to-landmark
            ' distance is within 10 inches, where the triangle becomes too small to trust.
            If (tirLandMark.Range > sngFifteenInches And distance_dead_reckon_travel > sngTenInches) Then   'reject if too close

                Dim sngAngleBotBearingTube As Single
                Dim intDeltaX As Integer, intDeltaY As Integer



                ' Interior angle at the robot between its heading and the landmark; a relative
                ' bearing of 30 or -30 gives 150. Zero and 180 are nudged so the sine used below
                ' is never zero.
                sngAngleBotBearingTube = 180.0F - Math.Abs(ftnConvertTo180(ftnRelativeLandMarkBearing(tirLandMark)))
                If sngAngleBotBearingTube = 0 Or sngAngleBotBearingTube = 180 Or sngAngleBotBearingTube = -180 Then
                    sngAngleBotBearingTube = sngAngleBotBearingTube + 0.01
                End If
                ' Law of sines ratio for the angle at the landmark; for range 20, distance 40 and
                ' angle 150 it is 20/40*0.5 = 0.25. Values outside 0 to 1 have no arcsine, so dead
                ' reckoning is returned.
                sngDistZeroToDeadReckoningInTicks = tirLandMark.Range / distance_dead_reckon_travel * Math.Sin(ftnDegreeToRadian(sngAngleBotBearingTube))

                If (sngDistZeroToDeadReckoningInTicks < 0 Or sngDistZeroToDeadReckoningInTicks > 1) Then

                    boolValidLocation = False
                    ftnFindPoseWhileMovingFwd = tbpDeadReckoning
                    Exit Function
                End If

                sngAngleToTheWall = ftnRadianToDegree(Math.Asin(sngDistZeroToDeadReckoningInTicks))

                ' Continuing the example, asin(0.25) is about 14.48 degrees, leaving about 15.52
                ' for the third angle and giving a side of 40/0.5*sin(15.52), about 21.4.
                sngAngleBotCornerCornerBot = 180.0F - sngAngleBotBearingTube - sngAngleToTheWall

                'NOTE:  Law of Sin  Side_Opposite_A / Sin a = Side_Opposite_B / Sin b
                sngDistBotToCornerInTicks = (distance_dead_reckon_travel / Math.Sin(ftnDegreeToRadian(sngAngleBotBearingTube))) * Math.Sin(ftnDegreeToRadian(sngAngleBotCornerCornerBot))
                'calculation errors rarely assign 30000+ inches to distance which causes bounds errors, therefore this check
                If sngDistBotToCornerInTicks > 99999 Then sngDistBotToCornerInTicks = 99999
                ' The distance is projected along the current heading; Y uses the negated angle,
                ' so positive headings move Y downward in map coordinates.
                intDeltaX = sngDistBotToCornerInTicks * Math.Cos(ftnDegreeToRadian(tbpBotPose.Orientation)) 'intDeltaX and intDeltaY are the vector difference between the estimated pose and the frontier
                intDeltaY = sngDistBotToCornerInTicks * Math.Sin(ftnDegreeToRadian(-tbpBotPose.Orientation))
                ' Integer division by the grid size converts the offset into map cells before it
                ' is added to the start location.
                tbpFound.Location.X = tbpFound.Location.X + (intDeltaX \ sngGridSize)
                tbpFound.Location.Y = tbpFound.Location.Y + (intDeltaY \ sngGridSize)

                tbpFound.Location = ftnCheckMapArrayLimits(tbpFound.Location)

                Dim sngRelativeLandMarkBearing As Single = ftnRelativeLandMarkBearing(tirLandMark)
                ' Heading is recovered as the map angle from the found cell to the landmark minus
                ' the bearing the camera saw.
                tbpFound.Orientation = ftnConvertTo360(ftnP1ToP2Angle(tbpFound.Location, tlmLandMark.LandMarkLocation) - sngRelativeLandMarkBearing)

                ' All four tests must pass: heading within the start uncertainty plus 10 degrees,
                ' location inside the dead-reckoning pose, inside the landmark's valid region, and
                ' not in a wall.
                If ftnAnglesWithinUncertainty(intLastAngleToBearing, tbpFound.Orientation, tbpStartingPose.OrientationUncertainty + 10) And
                    ftnLocationWithinPose(tbpFound.Location, tbpDeadReckoning) And
                    ftnLocationWithinLMValidRegion(tbpFound.Location, tlmLandMark) And
                    Not (ftnInWall(tbpFound.Location)) Then
                    'allowed if orientation estimate is NOT 10 degrees off from original (NOT realy known how far off the
                    '       robot can be while turning and still correctly determine the angle,  This should be a parameter - atThetaAllowed
                    boolValidLocation = True

                    ' For headings near zero the blend is done in the ConvertTo180 range; 350 and
                    ' 10 become -10 and 10, giving (-30+10)/4 = -5, or 355, where a direct average
                    ' would give 265.
                    If ftnOrientationPointsRight(tbpStartingPose.Orientation) Then
                        sngFwdOrientation = ftnConvertTo360((ftnConvertTo180(sngFwdOrientation) * 3.0F + ftnConvertTo180(tbpFound.Orientation)) / 4.0F)
                    Else
                        sngFwdOrientation = ftnConvertTo360((sngFwdOrientation * 3.0F + tbpFound.Orientation) / 4.0F)
                    End If

                    ' Writes the blended heading back to the shared starting pose, which is how
                    ' this fix affects the rest of the move.
                    tbpStartingPose.Orientation = sngFwdOrientation

                    tbpFound.Orientation = tbpStartingPose.Orientation

                Else
                    boolValidLocation = False
                    tbpFound = tbpDeadReckoning

                End If

                ftnFindPoseWhileMovingFwd = tbpFound

            Else
                boolValidLocation = False
                ftnFindPoseWhileMovingFwd = tbpDeadReckoning

            End If

            Exit Function

        End Function
        Private Function ftnFindPoseWhileTurning(ByVal tbpPose As typeBotPose, ByVal tlmLandMark As typeLandMark, ByVal tirLandMark As typeImageRecognized, ByRef boolValidLocation As Boolean) As typeBotPose

            On Error Resume Next
            ' boolShowMore is saved, switched off during the estimate and restored before
            ' returning.
            Dim boolShowMoreFlag As Boolean = boolShowMore

            Dim tbpDeadReckoning As typeBotPose
            tbpDeadReckoning = ftnLocalizeUsingDeadReckoning(tbpPose, 0.9F, tbpTargetPoseGlobal)

            Dim sngLastAngleToBearing As Single
            Dim tbpDeadReckonChecks As typeBotPose
            Dim tbpFound As typeBotPose
            Dim maxErrorInTicks As Integer


            tbpFound = tbpDeadReckoning
            tbpDeadReckonChecks = tbpDeadReckoning

            boolValidLocation = False
            ' Error allowance is twice the angular velocity with a floor of 11; a relocalization
            ' is attempted only when the location uncertainty in either axis exceeds it and the
            ' landmark is over 22 inches away.
            maxErrorInTicks = sngBotAngularVelocity * 2

            If (maxErrorInTicks < 11) Then maxErrorInTicks = 11
            If (tirLandMark.Range > ftnInchesToMapUnits(22.0F)) And
               (tbpPose.LocationUncertainty.X * sngGridSize > maxErrorInTicks Or
               tbpPose.LocationUncertainty.Y * sngGridSize > maxErrorInTicks) Then

                boolShowMore = False

                Dim sngLastUsedAngleToBearing As Single
                Dim sngLastAngularDist As Single
                Dim sngOrgCMDTime As DateTime
                Dim sngDeltaTime As Single

                sngOrgCMDTime = timeMoveCommandSent

                sngLastUsedAngleToBearing = ftnRelativeLandMarkBearing(tirLandMark)
                sngLastAngleToBearing = ftnP1ToP2Angle(tbpBotPose.Location, tlmLandMark.LandMarkLocation)
                ' collect backlog information to predate localization estimate
                sngLastAngularDist = Math.Abs(ftnAngleDifference(tbpStartingPose.Orientation, sngLastAngleToBearing))
                ' Angular distance still to turn, plus the camera bearing, estimates how long ago
                ' the frame matched the pose.
                sngLastAngularDist = sngLastAngularDist + ftnConvertTo180(sngLastUsedAngleToBearing)

                'changed Dec 1, 2009 to take in parameter for angular velocity to fix compile errors in this module
                sngDeltaTime = sngLastAngularDist / sngBotAngularVelocity

                ' The command time is moved back by that many seconds, for example 30 degrees at
                ' 15 per second gives 2000 ms, and restored after validation.
                timeMoveCommandSent = Now.AddMilliseconds(-sngDeltaTime * 1000)

                tbpFound = ftnPoseFromLM(tlmLandMark, tirLandMark, boolValidLocation, tbpFound)

                If (boolValidLocation) Then

                    tbpFound = ftnValidatePose(tbpFound, tbpDeadReckonChecks, boolValidLocation)
                End If

                timeMoveCommandSent = sngOrgCMDTime

                ' The Top loop increments the counter after this routine returns, so a value of 1
                ' here belongs to the second recognized frame.
                If (boolValidLocation And intLocalizationsWhileMoving = 1) Then
                    dblTurnPoseX = tbpPose.Location.X
                    dblTurnPoseY = tbpPose.Location.Y

                ElseIf (boolValidLocation) Then

                    ' Each valid fix moves the shared starting location one twelfth of the way;
                    ' start X 100 and found X 112 give (1100+112)/12, about 101.
                    dblTurnPoseX = (tbpStartingPose.Location.X * 11 + tbpFound.Location.X) / 12
                    dblTurnPoseY = (tbpStartingPose.Location.Y * 11 + tbpFound.Location.Y) / 12

                    tbpStartingPose.Location.X = dblTurnPoseX
                    tbpStartingPose.Location.Y = dblTurnPoseY
                    tbpFound.Location = tbpStartingPose.Location

                Else
                    boolValidLocation = False
                End If

            Else
                boolValidLocation = False
            End If

            boolShowMore = boolShowMoreFlag

            Return tbpFound

        End Function
    End Class


End Module
End Namespace
