Option Explicit On
Imports System.Math
Imports TorreRio.modPublicDeclarations
Imports TorreRio.modUtilities

Namespace TorreRio
Module modLocalizeTop
    Dim boolTemp As Boolean
    ''' <summary>
    ''' Returns the reference pose unchanged when movement is simulated, the program is shutting
    ''' down, or neither localizer gives a usable pose.
    ''' </summary>
    Function ftnLocalize_Top(ByVal tbpReferencePose As typeBotPose) As typeBotPose

        'control subroutine that manages the localization subs that the computer top sends to the RR Server.

        Try
            boolLocalizationInProgress = True
            ' This default is returned if neither result below is usable, and also if an exception
            ' is caught.
            ftnLocalize_Top = tbpReferencePose

            If boolSimulatedMovement = False And boolShutDown = False Then ' Sub will not execute if in simulated movement mode or shutting down.
                Dim boolVisualLMsUsed, boolLineLMsUsed, boolIRLMsUsed As Boolean
                Dim tbpNewPose2DScan, tbpNewPoseVisualLMs As typeBotPose

                ' Taken before the localizers run and written back at the end, so any change they
                ' make to boolSettingsChanged is undone.
                Dim boolTemporarySettingsChanged As Boolean = boolSettingsChanged
                Dim fltBotBearing As Single
                ' Both localizers receive the orientation after ftnConvertTo360.
                tbpReferencePose.Orientation = ftnConvertTo360(tbpReferencePose.Orientation)

                boolVisualLMsUsed = False
                boolLineLMsUsed = False
                boolIRLMsUsed = False
                fltBotBearing = 0

                'Run the Localize function in modLocalize2Dscan
                strStatusDriving = CStr(intDrivingSequenceNumber) & ":  Localize = "
                ' As the branches below show, boolVisualLMsUsed marks the 2D scan pose as usable
                ' and boolLineLMsUsed marks the visual landmark pose as usable.
                tbpNewPose2DScan = ftnLocalizeFrom2DScan_Top(ftnLocalize_Top, tbpReferencePose, boolBotIsMoving, boolVisualLMsUsed, fltBotBearing)

                If ftnVisualRecognizerEnabled() = True Then
                    ' Visual recognition runs only if the scan pose is not usable or its
                    ' uncertainty factor is above 442.
                    If boolVisualLMsUsed = False Or ftnPoseUncertaintyFactor(tbpNewPose2DScan) > 442 Then
                        Call subStartImageRecognition()

                        'Call function to localize visual landmarks
                        tbpNewPoseVisualLMs = ftnLocalizeUsingVisualLMsTop(ftnLocalize_Top, tbpReferencePose, boolLineLMsUsed)
                    End If
                End If

                ' When both poses are usable they are averaged; otherwise the one usable pose is
                ' taken.
                If boolVisualLMsUsed = True And boolLineLMsUsed = True Then  'then both the visual landmarks and the 2D scan gave a valid result
                    ftnLocalize_Top = ftnFindAvgPose(tbpNewPose2DScan, tbpNewPoseVisualLMs, 0S)
                ElseIf boolVisualLMsUsed = True Then
                    ftnLocalize_Top = tbpNewPose2DScan
                ElseIf boolLineLMsUsed = True Then
                    ftnLocalize_Top = tbpNewPoseVisualLMs
                End If

                'update the pose on the display
                frmDebug.WritePose(ftnElapsedTime() & "       Pose Derived From All Data      ", ftnLocalize_Top)
                boolSettingsChanged = boolTemporarySettingsChanged

                ' The map is redrawn here only while not driving to a destination.
                If boolDrivingToDestination = False Then
                    frmTorreRioTop.subGuiUpdate()
                End If
            End If

            boolLocalizationInProgress = False

        Catch
            boolLocalizationInProgress = False
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocalize_Top")
        End Try


    End Function

    ''' <summary>
    ''' With SLAM on, the particle filter gives the pose (its best particle); otherwise a fresh scan
    ''' is matched against the given particle's map. boolGoodLocalization is returned ByRef. Simulated
    ''' movement and shutdown return the pose unchanged and not good.
    ''' </summary>
    Function ftnLocalizeTop(ByVal tbpEstimatedPose As typeBotPose, ByVal intParticleNumber As Integer, ByRef boolGoodLocalization As Boolean) As typeBotPose
        ftnLocalizeTop = tbpEstimatedPose
        boolGoodLocalization = False
        If boolSimulatedMovement Or boolShutDown Then Exit Function
        boolLocalizationInProgress = True
        Try
            Dim sngError As Single
            If boolSlam Then
                ftnLocalizeTop = ftnLocalizeRBPF_Top(tbpEstimatedPose, boolGoodLocalization, sngError)
            Else
                ftnLocalizeTop = ftnLocalizeFrom2DScanTop(tbpEstimatedPose, intParticleNumber, boolGoodLocalization, sngError)
            End If
            frmDebug.WritePose(ftnElapsedTimeS() & " ftnLocalizeTop: error " & FormatNumber(sngError, 2) & ", good " & boolGoodLocalization, ftnLocalizeTop)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnLocalizeTop :  " & ex.ToString)
        End Try
        boolLocalizationInProgress = False
    End Function

    ''' <summary>
    ''' Thread entry for Tools > Localize: localizes tbpBotPose on the best particle's map. The GUI
    ''' timer redraws it.
    ''' </summary>
    Sub subLocalizeTop()
        Dim boolGoodLocalization As Boolean
        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolGoodLocalization)
        strStatusDriving = If(boolGoodLocalization, "Localized", "Localization failed")
    End Sub

    ''' <summary>
    ''' Returns the reference pose unchanged; no accelerometer data is read here.
    ''' </summary>
    Function ftnAccelerometerCheck(ByVal tbpReferencePose As typeBotPose) As typeBotPose
        Dim tbp As typeBotPose

        tbp = tbpReferencePose

        Return tbp

    End Function

    ''' <summary>
    ''' Intersects the two uncertainty boxes. For example, X of 100±20 (80..120) and 110±30
    ''' (80..140) overlap in 80..120, giving 100±20.
    ''' </summary>
    Function ftnFindPoseOverlap(ByVal tbpNewPoseReading As typeBotPose, ByVal tbpReferencePose As typeBotPose) As typeBotPose
        'Combines two poses and their uncertaintites as the overlap of the two
        Dim tbpTempNewPose, tbpTempRefPose As typeBotPose

        tbpTempNewPose = tbpNewPoseReading
        tbpTempRefPose = tbpReferencePose
        'Find the overlap's x-max, y-max, x-min and y-min of the newpose and refpose uncertainties
        Dim shtNewXMax, shtNewYMax, shtNewXMin, shtNewYMin, shtRefXMax, shtRefYMax, shtRefXMin, shtRefYMin As Short

        ' The overlap's upper edge is the lower of the two upper edges.
        If tbpTempNewPose.Location.X + tbpTempNewPose.LocationUncertainty.X > tbpTempRefPose.Location.X + tbpTempRefPose.LocationUncertainty.X Then
            shtNewXMax = tbpTempRefPose.Location.X + tbpTempRefPose.LocationUncertainty.X
        Else
            shtNewXMax = tbpTempNewPose.Location.X + tbpTempNewPose.LocationUncertainty.X
        End If

        If tbpTempNewPose.Location.Y + tbpTempNewPose.LocationUncertainty.Y > tbpTempRefPose.Location.Y + tbpTempRefPose.LocationUncertainty.Y Then
            shtNewYMax = tbpTempRefPose.Location.Y + tbpTempRefPose.LocationUncertainty.Y
        Else
            shtNewYMax = tbpTempNewPose.Location.Y + tbpTempNewPose.LocationUncertainty.Y
        End If

        ' The overlap's lower edge is the higher of the two lower edges.
        If tbpTempNewPose.Location.X - tbpTempNewPose.LocationUncertainty.X < tbpTempRefPose.Location.X - tbpTempRefPose.LocationUncertainty.X Then
            shtNewXMin = tbpTempRefPose.Location.X - tbpTempRefPose.LocationUncertainty.X
        Else
            shtNewXMin = tbpTempNewPose.Location.X - tbpTempNewPose.LocationUncertainty.X
        End If

        If tbpTempNewPose.Location.Y - tbpTempNewPose.LocationUncertainty.Y < tbpTempRefPose.Location.Y - tbpTempRefPose.LocationUncertainty.Y Then
            shtNewYMin = tbpTempRefPose.Location.Y - tbpTempRefPose.LocationUncertainty.Y
        Else
            shtNewYMin = tbpTempNewPose.Location.Y - tbpTempNewPose.LocationUncertainty.Y
        End If

        'Use the overlap's x-max and x-min to find x-location center and x uncertainty
        tbpTempNewPose.LocationUncertainty.X = (shtNewXMax - shtNewXMin) \ 2 'Uncertainty cannot be a fraction
        ' Integer halving puts the center toward the max. For example, 80..115 gives uncertainty
        ' 17 and center 98.
        tbpTempNewPose.Location.X = shtNewXMax - tbpTempNewPose.LocationUncertainty.X 'location is the center

        'Use the overlap's y-max and y-min to find y-location center and y uncertainty
        tbpTempNewPose.LocationUncertainty.Y = (shtNewYMax - shtNewYMin) \ 2 'Uncertainty cannot be a fraction
        tbpTempNewPose.Location.Y = shtNewYMax - tbpTempNewPose.LocationUncertainty.Y 'location is the center

        tbpTempNewPose = ftnMinPoseUncertainty(tbpTempNewPose)
        Return tbpTempNewPose

    End Function

End Module
End Namespace
