' Merges a compass heading into the robot's pose estimate, both when localization asks for it and
' on a timer while the robot is idle. The heading is 90 minus the compass reading minus a user-set
' offset, brought into range by ftnConvertTo360. Near spots that boolCompassIsSuspect flags, the
' heading is trusted less (uncertainty 30) than elsewhere (16). With no compass attached,
' intApiOrientation and intApiUncertainty stand in, and the uncertainty is reset to 9999 once
' applied. Large disagreements with the estimate are settled by ftnCompassCheck, which compares
' full localization runs for both headings.
Namespace TorreRio
Public Class frmCompass

    ''' <summary>
    ''' Pauses the timer while the spatial sensor is set up so no tick reads a heading mid-setup;
    ''' errors are ignored.
    ''' </summary>
    Public Sub subCompassLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next
        Timer1.Enabled = False
        frmSpatial.subPhidgetSpatialLoad(sender, e)
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Returns the estimate unchanged unless a compass or API heading is tighter than its current
    ''' orientation uncertainty. Example: with the compass attached, not suspect, and an estimate
    ''' uncertainty of 20, the compass heading replaces it at 16; at 10 the estimate is kept.
    ''' </summary>
    Public Function ftnLocalizeUsingCompass(ByVal tbpEstimatedPose As typeBotPose, _
                                            ByVal tbpTargetPose As typeBotPose) As typeBotPose
        Try
            ftnLocalizeUsingCompass = tbpEstimatedPose

            If Not boolSimulatedMovement Then

                If boolDebugCompass Then
                    frmDebug.WritePose("ftnLocalizeUsingCompass  tbpEstimatedPose ", tbpEstimatedPose)
                End If

                ' The first matching branch wins, and each replaces the heading only when the
                ' estimate's uncertainty is at least the value it sets, so the result never
                ' becomes less certain.
                If boolCompassIsSuspect(tbpEstimatedPose.Location.X, tbpEstimatedPose.Location.Y) And _
                    boolCompassAttached And _
                    tbpEstimatedPose.OrientationUncertainty >= 30 Then

                    ftnLocalizeUsingCompass.OrientationUncertainty = 30
                    ' Example: compass reading 30 with offset 10 gives 90 - 30 - 10 = 50.
                    ftnLocalizeUsingCompass.Orientation = Int(ftnConvertTo360(90 - intCompassOrientation - intCompassOrientationOffset))

                ElseIf Not boolCompassIsSuspect(tbpEstimatedPose.Location.X, tbpEstimatedPose.Location.Y) And _
                       boolCompassAttached And _
                    tbpEstimatedPose.OrientationUncertainty >= 16 Then

                    ftnLocalizeUsingCompass.OrientationUncertainty = 16
                    ftnLocalizeUsingCompass.Orientation = Int(ftnConvertTo360(90 - intCompassOrientation - intCompassOrientationOffset))

                ElseIf Not boolCompassAttached And _
                      Not boolCompassIsSuspect(tbpEstimatedPose.Location.X, tbpEstimatedPose.Location.Y) And _
                      intApiUncertainty <= tbpEstimatedPose.OrientationUncertainty Then
                    ftnLocalizeUsingCompass.OrientationUncertainty = intApiUncertainty
                    ftnLocalizeUsingCompass.Orientation = intApiOrientation
                End If

                ' This is 0 when no branch fired, because the result still equals the estimate.
                Dim intDelta As Short = Math.Abs(ftnAngleDifference(ftnLocalizeUsingCompass.Orientation, tbpEstimatedPose.Orientation))

                If boolCompassAttached Or intApiUncertainty < 100 Then
                    ' A jump larger than the estimate's own uncertainty is rejected. Between 15
                    ' and that uncertainty, ftnCompassCheck decides. Example: uncertainty 40 and
                    ' delta 25 goes to the check; delta 45 keeps the estimate.
                    If intDelta > tbpEstimatedPose.OrientationUncertainty Then
                        ftnLocalizeUsingCompass = tbpEstimatedPose

                    ElseIf intDelta > 14 Then
                        ftnLocalizeUsingCompass = ftnCompassCheck(ftnLocalizeUsingCompass, tbpEstimatedPose)

                    End If

                    frmDebug.WritePose(modLocalizeDeadReckoning.ftnElapsedTime & _
                                       "       Pose Derived From Compass       ", _
                                       ftnLocalizeUsingCompass)

                    ' Marks the API heading as used so later calls fail the < 100 test and do not
                    ' reapply it.
                    intApiUncertainty = 9999

                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocalizeUsingCompass")
        End Try
    End Function


    ''' <summary>
    ''' Localizes from the same location twice, once with the estimated heading and once with the
    ''' compass heading. Both runs use the compass uncertainty, so only the heading differs. The
    ''' compass pose wins only if its uncertainty factor is more than 50 below the estimate's.
    ''' </summary>
    Public Function ftnCompassCheck(ByVal tbpCompassPose As typeBotPose, _
                                    ByVal tbpEstimatedPose As typeBotPose) As typeBotPose
        Try
            ' Assigned first so an exception still returns the estimate.
            ftnCompassCheck = tbpEstimatedPose

            If boolDebugCompass Then
                frmDebug.WritePose("ftnCompassCheck  tbpEstimatedPose ", tbpEstimatedPose)
                frmDebug.WritePose("ftnCompassCheck  tbpCompassPose ", tbpCompassPose)
            End If

            Dim tbpReadingPose As typeBotPose = tbpEstimatedPose

            tbpReadingPose.OrientationUncertainty = tbpCompassPose.OrientationUncertainty

            Dim tbpEstimatedLocalized, tbpReadingLocalized As typeBotPose

            tbpEstimatedLocalized = ftnLocalize_Top(tbpReadingPose)

            tbpReadingLocalized = ftnLocalize_Top(tbpCompassPose)

            If ftnPoseUncertaintyFactor(tbpReadingLocalized) < ftnPoseUncertaintyFactor(tbpEstimatedLocalized) - 50 Then
                ftnCompassCheck = tbpCompassPose
                frmDebug.subWriteLogs(Color.Black, "      (Compass Check confirms unexpected orientation)")
            Else
                ftnCompassCheck = tbpEstimatedPose
                frmDebug.subWriteLogs(Color.Black, "      (Compass Check cannot confirm unexpected orientation.  )")
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnCompassCheck")
        End Try
    End Function

    Private Sub subUpdateOrientation(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Try


            ' Disabled during the tick so a slow tick cannot overlap the next one; it is
            ' re-enabled at the end and in the Catch.
            Timer1.Enabled = False


            ' Updates only while the robot is still and the user is not editing the orientation
            ' control.
            If boolCompassAttached And Not boolBotIsMoving And _
                Not frmTorreRioTop.updnOrientation.Focused Then
                Me.Refresh()
                Dim shtOrientation As Short = Int(ftnConvertTo360(90 - intCompassOrientation - intCompassOrientationOffset))

                txtOrientation.Text = shtOrientation.ToString

                ' In SLAM mode the compass sets the heading unconditionally at 16. Otherwise it
                ' does so only when not driving and not mid-docking, with the same
                ' suspect/not-suspect tightening as ftnLocalizeUsingCompass.
                If boolSlam Then
                    tbpBotPose.Orientation = shtOrientation
                    tbpBotPose.OrientationUncertainty = 16
                    frmTorreRioTop.subUpdateStatusLine()
                    subDrawBot(tbpBotPose)

                ElseIf Not boolDrivingToDestination And _
                       (Not boolDock Or boolDocked Or boolPause) Then

                    If tbpBotPose.OrientationUncertainty >= 30 And _
                    boolCompassIsSuspect(tbpBotPose.Location.X, tbpBotPose.Location.Y) Then
                        tbpBotPose.OrientationUncertainty = 30
                        tbpBotPose.Orientation = shtOrientation

                        frmTorreRioTop.subUpdateStatusLine()
                        subDrawBot(tbpBotPose)

                    ElseIf tbpBotPose.OrientationUncertainty >= 16 And _
                        Not boolCompassIsSuspect(tbpBotPose.Location.X, tbpBotPose.Location.Y) Then
                        tbpBotPose.OrientationUncertainty = 16
                        tbpBotPose.Orientation = shtOrientation

                        frmTorreRioTop.subUpdateStatusLine()
                        subDrawBot(tbpBotPose)

                    End If
                End If
            Else
                txtOrientation.Text = "---"
            End If

            Timer1.Enabled = True

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subUpdateOrientation")
            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Detaching and clearing boolCompassAttached makes later localization fall back to the API
    ''' heading.
    ''' </summary>
    Private Sub me_exit(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.FormClosed
        On Error Resume Next
        frmSpatial.spatial_Detach(sender, e)
        boolCompassAttached = False
        frmTorreRioTop.subUpdateStatusLine()

    End Sub

    Private Sub mnuOreientationOffset_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOreientationOffset.Click
        On Error Resume Next
        Dim strOffset As String = _
            InputBox("Enter Orientation Offset ", "Orientation Offset", Str(intCompassOrientationOffset))

        ' Cancel returns an empty string, leaving the offset unchanged. Int rounds down, so "12.7"
        ' gives 12 and "-3.5" gives -4.
        If strOffset <> "" And IsNumeric(strOffset) Then
            intCompassOrientationOffset = Int(strOffset)
            boolSettingsChanged = True
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Hiding rather than closing skips FormClosed, so the sensor stays attached and the timer
        ' keeps ticking.
        Me.Visible = False
    End Sub


    Private Sub frmCompass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace
