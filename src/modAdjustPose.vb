' Moves the robot from an estimated pose to a destination pose. ftnAdjustPose first localizes, and
' retries with wider uncertainty if that fails; it then turns, drives forward, localizes again,
' and hands off to ftnTurnToFinalOrientation for the final heading. That second routine repeats
' turn-and-localize until the heading is close enough. Both routines share the global stop, pause
' and shutdown flags, intBestParticle and strStatusDriving. They log exceptions rather than raise
' them.
Namespace TorreRio
Module modAdjustPose ' adjust pose based on final robot coordinates and orientation

    Public Function ftnAdjustPose( _
                             ByVal tbpEstimatedPose As typeBotPose, _
                             ByVal tbpDestination As typeBotPose _
                             ) As typeBotPose
        Try
            ' assume this is called because can see a final Destination but not at it.

            'Something like 1m and want to know where I am, and orientation

            Dim bConfident As Boolean = False
            ' bConfident is read after this call to decide whether a second localization is
            ' needed.
            tbpEstimatedPose = ftnLocalizeTop(tbpEstimatedPose, intBestParticle, bConfident)

            If Not bConfident Then
                ' The estimate's uncertainty grows by 6 in X and Y and by 25 in orientation before
                ' the retry, so the second localization starts less sure of the pose.
                tbpEstimatedPose.LocationUncertainty.X += 6
                tbpEstimatedPose.LocationUncertainty.Y += 6
                tbpEstimatedPose.OrientationUncertainty += (25)


                tbpEstimatedPose = ftnLocalizeTop(tbpEstimatedPose, intBestParticle, bConfident)
            End If
            ' Start driving
            ftnAdjustPose = tbpEstimatedPose

            frmDebug.WritePose(vbNewLine & ftnElapsedTimeS() & " ====================  Adjust Pose To ", tbpDestination)
            strStatusDriving = "Pose Adjustment"


            If Not ftnMapLocationsEqual(tbpEstimatedPose.Location, tbpDestination.Location) Then
                subCheckForPause()

                ' This compares headings exactly, so any nonzero difference triggers a turn.
                If tbpEstimatedPose.Orientation <> tbpDestination.Orientation Then
                    ftnAdjustPose = ftnBotTurn(tbpEstimatedPose, False, tbpDestination)
                End If


                '    the bot moves in an arc around the point it has been set.
                '    so complete the turn AND THEN do the move

                If Not ftnMapLocationsEqual(ftnAdjustPose.Location, tbpDestination.Location) Then

                    ftnAdjustPose = ftnBotFwd(ftnAdjustPose, tbpDestination)


                End If

                ' The pose is localized again after the drive so the final orientation check uses
                ' a measured pose.
                ftnAdjustPose = ftnLocalizeTop(ftnAdjustPose, intBestParticle, False)


            End If ' Destination

            If boolDebugArm Then frmDebug.WritePose(ftnElapsedTimeS() & " ====================  ftnDriveCloserToDestination : At destination ", ftnAdjustPose)

            ' A final heading correction runs only while the pose still differs from the
            ' destination.
            If Not ftnPosesEqual(ftnAdjustPose, tbpDestination) Then _
                ftnAdjustPose = ftnTurnToFinalOrientation(ftnAdjustPose, _
                                                    tbpDestination)
            strStatusDriving = "Pose Adjusted"


            frmDebug.WritePose(vbNewLine & ftnElapsedTimeS() & " ====================  Adjust Pose COMPLETE ", ftnAdjustPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnAdjustPose :  " & ex.ToString)
        End Try

    End Function

    Public Function ftnTurnToFinalOrientation( _
                             ByVal tbpEstimatedPose As typeBotPose, _
                             ByVal tbpDestination As typeBotPose _
                             ) As typeBotPose
        Try
            ftnTurnToFinalOrientation = tbpEstimatedPose
            ' Under stop, pause or shutdown, the input pose is returned untouched.
            If boolStop Or boolPause Or boolShutDown Then

            Else

                Dim intB As Integer = 0

                ' The loop ends once the heading error, normalized by ftnConvertTo180, is within
                ' 2, or after three tries, or on stop or shutdown.
                Do Until Math.Abs(ftnConvertTo180(tbpDestination.Orientation - ftnTurnToFinalOrientation.Orientation)) <= 2 Or intB = 3 Or boolStop Or boolShutDown

                    ' The target takes the current location, so each turn differs from the current
                    ' pose only in heading.
                    tbpDestination.Location = ftnTurnToFinalOrientation.Location
                    intB += 1
                    frmDebug.WritePose(" ============================= ftnTurnToFinalOrientation : tbpDestination " & intB & " ", tbpDestination)

                    ftnTurnToFinalOrientation = ftnBotTurn(ftnTurnToFinalOrientation, False, tbpDestination)

                    ' Each turn is followed by localization, so the next loop test sees a measured
                    ' heading.
                    ftnTurnToFinalOrientation = ftnLocalizeTop(ftnTurnToFinalOrientation, intBestParticle, True)
                    subCheckForPause()

                Loop
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnTurnToFinalOrientation :  " & ex.ToString)
        End Try
    End Function

End Module
End Namespace
