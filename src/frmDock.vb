' Edits the dock's map position, heading, back-in choice and charge triggers, and drives the bot
' onto its charger. The form's handlers write each control straight into shared globals such as
' tmcDock, intDockOrientation and boolDockBackIn and set boolSettingsChanged, so Cancel relies on
' reloading the stored settings from the main form. subDock runs the docking sequence: it
' localizes, drives to the point from ftnPreDockLocation, then repeats subPreDockAdjust and
' ftnDockMakeContact, calling subUnDock after each failed contact. Success is judged by a rise in
' battery voltage over a reading taken just before the final approach. The shared flags boolStop,
' boolPause and boolShutDown are checked throughout to abandon the sequence.
Namespace TorreRio
Public Class frmDock

#Region "Variables"
    'variables declared in Global Declaration
#End Region

#Region "Form Load / Close"
    '  ---------- ---------- ---------- ---------- ---------- ---------- ---------  Form Load / Close
    Private Sub subDockLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '   This sub displays the current Dock settings
        On Error Resume Next

        ' Setting a NumericUpDown Value outside its Minimum to Maximum range throws, and On Error
        ' Resume Next then skips only that assignment, leaving the control at its old value while
        ' the later lines still run. Each assignment that changes a value also raises that
        ' control's change handler below, which writes the same value back to its global and sets
        ' boolSettingsChanged.
        UpDnLocX.Value = modPublicDeclarations.tmcDock.X
        UpDnLocY.Value = modPublicDeclarations.tmcDock.Y
        updnOrientation.Value = intDockOrientation
        UpDownPCTrigger.Value = intDockTriggerPC
        txtBotBatteryTrigger.Text = sngDockTriggerBot.ToString
        chkBackIn.Checked = boolDockBackIn
    End Sub

#End Region

#Region "Control Code"
    '  ---------- ---------- ---------- ---------- ---------- ---------- ---------  Control Code

    '*****   UpDnLocX_ValueChanged   *************************************************************************************************     UpDnLocX_ValueChanged
    Private Sub UpDnLocX_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnLocX.ValueChanged
        On Error Resume Next

        boolSettingsChanged = True
        modPublicDeclarations.tmcDock.X = UpDnLocX.Value
        ' tmcDock is replaced by whatever ftnCheckMapArrayLimits returns, and the next line puts
        ' that X back into the control; if it differs from what was entered, the assignment raises
        ' this handler again with the returned value.
        modPublicDeclarations.tmcDock = modUtilities.ftnCheckMapArrayLimits(modPublicDeclarations.tmcDock)
        UpDnLocX.Value = modPublicDeclarations.tmcDock.X
    End Sub
    '*****   UpDnLocY_ValueChanged   ****************************************************************************************************     UpDnLocY_ValueChanged
    Private Sub UpDnLocY_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnLocY.ValueChanged
        On Error Resume Next

        modPublicDeclarations.tmcDock.Y = UpDnLocY.Value
        ' Same round trip as for X: the returned location is stored and its Y is shown, which can
        ' raise this handler a second time.
        modPublicDeclarations.tmcDock = modUtilities.ftnCheckMapArrayLimits(modPublicDeclarations.tmcDock)
        UpDnLocY.Value = modPublicDeclarations.tmcDock.Y
        boolSettingsChanged = True
    End Sub
    '*****   updnOrientation_ValueChanged   *********************************************************************************************     updnOrientation_ValueChanged
    Private Sub updnOrientation_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnOrientation.ValueChanged
        On Error Resume Next

        ' Writes go straight to the global with no staging copy, so the change is live before OK
        ' is pressed.
        intDockOrientation = updnOrientation.Value
        boolSettingsChanged = True
    End Sub
    '*****   ChkBackIn_CheckedChanged   **************************************************************************************************     ChkBackIn_CheckedChanged
    Private Sub ChkBackIn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkBackIn.CheckedChanged
        On Error Resume Next

        boolDockBackIn = chkBackIn.Checked
        boolSettingsChanged = True
    End Sub
    '*****   UpDownPCTrigger_ValueChanged   **********************************************************************************************     UpDownPCTrigger_ValueChanged
    Private Sub UpDownPCTrigger_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDownPCTrigger.ValueChanged
        On Error Resume Next

        intDockTriggerPC = UpDownPCTrigger.Value
        boolSettingsChanged = True
    End Sub
    '*****   txtBotBatteryTrigger_TextChanged   ******************************************************************************************     txtBotBatteryTrigger_TextChanged
    Private Sub txtBotBatteryTrigger_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBotBatteryTrigger.TextChanged
        On Error Resume Next

        ' Empty text leaves the previous trigger unchanged; otherwise Val reads only the leading
        ' number, so "12.5V" gives 12.5 and "abc" gives 0.
        If txtBotBatteryTrigger.Text <> "" Then
            sngDockTriggerBot = Val(txtBotBatteryTrigger.Text)
        End If
1:
        boolSettingsChanged = True
    End Sub
    '*****   OK_Button_Click   **********************************************************************************************************     OK_Button_Click
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        ' Closing also raises FormClosing, handled by Exit_Click, so the main window's
        ' subGuiUpdate runs twice on OK.
        Me.Visible = False
        frmTorreRioTop.subGuiUpdate()
        Me.Close()
    End Sub
    '   *****   Cancel_Button_Click   **************************************************************************************************     Cancel_Button_Click
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
        ' Because the change handlers have already written to the globals, the stored settings are
        ' reloaded through the main form's load-settings menu handler to undo them; the landmark
        ' array is passed only as that handler's sender argument.
        frmTorreRioTop.mnuLoadSettings_Click(modPublicDeclarations.tlmLandMarkArray, e)
    End Sub
    '*****   Exit_Click   ***************************************************************************************************************     Exit_Click
    Private Sub Exit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        ' Runs on every close path, including OK and Cancel, so the main window is refreshed
        ' however the dialog is dismissed.
        Me.Visible = False
        frmTorreRioTop.subGuiUpdate()
    End Sub
#End Region

#Region "Docking Subs"
    '*****************************************   Dock Control   *****************************************************************************************************************************************
    '*****   subDock   *******************************************************************************************************************************************************************   subDock
    Public Sub subDock()
        Try
            boolDock = True
            ftnSendCommand("play phraseA 'Docking.'")
            boolRangeReadingsAreFresh = False

            'Establish initial Bot location and skip to LandMark for recovery or drive to DockSiteLocation if Bot location is known
            tbpBotPose = ftnLocalize_Top(tbpBotPose)
            ' Driving to the predock point is followed by a fresh localization so subPreDockAdjust
            ' starts from an updated pose.
            subDriveToPreDock()
            tbpBotPose = ftnLocalize_Top(tbpBotPose)

            ' Each pass aligns, honors a pause, then makes the final approach. subUnDock only
            ' moves when the pose sits at tmcDock or boolDocked is set, so after a miss the bot
            ' backs out only if its estimate already put it on the dock. If the bot is lost after
            ' localizing, ftnLostRecoveryTop gets one attempt, and if it is still lost the Until
            ' clause ends the loop.
            Do
                'Do a final adjustment of Bot pose then make contact with Dock
                subPreDockAdjust()
                subCheckForPause()
                boolDocked = ftnDockMakeContact()

                'If failure then check Bot orientation and reposition to make another run
                If Not boolDocked Then
                    subUnDock()
                End If
                tbpBotPose = ftnLocalize_Top(tbpBotPose)
                If Not boolDocked And ftnIAmLost(tbpBotPose) Then
                    ftnLostRecoveryTop(tbpBotPose, tbpBotPose)
                End If

            Loop Until boolDocked Or boolStop Or ftnIAmLost(tbpBotPose) Or boolShutDown
            'set final pose to dock location and orientation
            If boolDocked And Not boolStop And Not boolShutDown Then
                ' Even on success, a lost estimate is re-localized with range readings marked not
                ' fresh; afterwards only Location is overwritten with tmcDock, and Orientation
                ' keeps the localized value.
                If ftnIAmLost(tbpBotPose) Then
                    boolRangeReadingsAreFresh = False
                    tbpBotPose = ftnLocalize_Top(tbpBotPose)
                End If
                tbpBotPose.Location = tmcDock
                ' Form controls are touched only when running on the main form's thread; from a
                ' worker thread the status text, color and menu check are skipped while the spoken
                ' message still plays.
                If frmTorreRioTop.InvokeRequired = False Then
                    frmDebug.subWriteFinishedMessage()
                    frmTorreRioTop.StatusDriving.ForeColor = Color.Black
                    strStatusDriving = "DOCKED"
                    frmTorreRioTop.mnuDock.Checked = False
                End If
                ftnSendCommand("play phraseA 'Docking Completed.'")

                ' Resetting the counter treats the known dock position as a fresh localization.
                intMovementsSinceLocalization = 0
                boolDocked = True
            ElseIf boolStop Then
                boolDocked = False
                frmTorreRioTop.mnuDock.Checked = False
                ftnSendCommand("play phrase 'By your command.'")
            Else
                boolDocked = False
                frmTorreRioTop.mnuDock.Checked = False
                ftnSendCommand("play phraseA 'Docking Failed.'")
            End If
            frmTorreRioTop.subGuiUpdate()
        Catch ex As Exception
            ' Any exception abandons the sequence with only a log entry and no spoken result.
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subDock")
        End Try
    End Sub
    '*****   subUnDock   *****************************************************************************************************************************************************************   subUnDock
    Public Sub subUnDock()
        Dim tbpBotPoseClone As typeBotPose

        Try
            ' Undocking runs only when not stopped, paused or shutting down, and either boolDocked
            ' is set or the estimated location equals tmcDock.
            If Not boolStop And Not boolPause And (ftnMapLocationsEqual(tbpBotPose.Location, tmcDock) Or boolDocked) And Not boolShutDown Then
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, Now & "    --------------------------  UnDocking.  ----------------------- ")
                boolPoseConfirmedAfterCollision = True
                tbpBotPoseClone = tbpBotPose
                ' Backed in, the charger is behind the bot, so the target is six inches at offset
                ' 0; nose in, the target is at offset 180, four inches plus the bot radius, so the
                ' body clears the charger before any turn.
                If boolDockBackIn Then
                    tbpBotPoseClone.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, sngSixInches)
                Else
                    tbpBotPoseClone.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, sngFourInches + sngBotRadius)
                End If
                If Not boolMute Then
                    ' Five beeps 200 ms apart give about one second of audible warning before the
                    ' bot moves.
                    For i As Integer = 1 To 5
                        subWait(200)
                        Beep()
                    Next
                End If
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpBotPoseClone)
                ' Set to 99 before ftnPostMovement so that routine sees a large count of moves
                ' since the last localization after leaving the dock.
                intMovementsSinceLocalization = 99
                tbpBotPose = ftnPostMovement(tbpBotPose, "Fwd", tbpBotPose, tbpBotPoseClone)
                boolDocked = False
                frmTorreRioTop.mnuDock.Checked = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subUnDock")
        End Try
    End Sub
    '*****   ftnGetBatteryPreDock   *******************************************************************************************************************************************   ftnGetBatteryPreDock
    Public Function ftnGetBatteryPreDock() As Single
        Dim sngBotBatteryVoltageLast As Single
        Dim dtmTimeout As Date

        On Error Resume Next
        ' Readings repeat until the voltage stops falling by 1% or more between two readings, or 4
        ' s pass, or a stop or shutdown arrives. Example: last 12.0, next 11.85 is a drop of 0.15,
        ' above 0.12, so it reads again; next 11.80 drops only 0.05, the loop ends and 11.85 is
        ' returned. A rising reading gives a negative drop and also ends the loop. This relies on
        ' sngBotBatteryVoltage being updated by the battery command.
        ftnSendCommand("battery")
        dtmTimeout = Now.AddMilliseconds(4000)
        Do
            sngBotBatteryVoltageLast = sngBotBatteryVoltage
            ftnSendCommand("battery")
        Loop Until sngBotBatteryVoltageLast - sngBotBatteryVoltage < sngBotBatteryVoltageLast / 100! Or boolStop Or boolShutDown Or Now > dtmTimeout
        Return sngBotBatteryVoltageLast
    End Function
    '*****   subDriveToPreDock   *********************************************************************************************************************************************   subDriveToPreDock
    Public Sub subDriveToPreDock()
        On Error Resume Next

        ' The destination is stored in the shared tmcDestination before driving there.
        tmcDestination = ftnPreDockLocation()
        subDriveToDestination_Top(tmcDestination)
        tbpBotPose = ftnLocalize_Top(tbpBotPose)
    End Sub
    '*****   subPreDockAdjust   **********************************************************************************************************************************************   subPreDockAdjust
    Public Sub subPreDockAdjust()
        'This is Bot considers sequence of movements cautious because it suspects it may be Lost.
        'If Bot is Lost, then movements are more carefully layed out to avoid obstacles and go straight out from the dock
        'if not lost then Bot simply seeks the calculated PreDock location.
        Dim intBearingToPossibleMapLocation, sngOrientationNearPreDock As Single
        ' In the Dim above, the As clause covers both names, so intBearingToPossibleMapLocation is
        ' a Single despite its prefix and keeps fractional bearings.
        Dim boolOrignalBoolEnableLocalizationWhileMoving As Boolean
        Dim tbpBotPoseClone As typeBotPose

        Try
            ' Localization during travel is switched off for the loop and restored after it on a
            ' normal exit from the Try.
            boolOrignalBoolEnableLocalizationWhileMoving = boolEnableLocalizationWhileMoving
            boolEnableLocalizationWhileMoving = False             'Turn this off to prevent compound localizations while traveling

            ' Target heading is the dock orientation, or its opposite when backing in, since the
            ' bot then faces away from the charger.
            sngOrientationNearPreDock = intDockOrientation
            If boolDockBackIn Then
                sngOrientationNearPreDock = ftnConvertTo360(sngOrientationNearPreDock + 180)
            End If
            ' Keeps adjusting while not stopped, shut down or lost and any one holds: more than 3
            ' inches from the predock point, heading more than 12 degrees from the target, or more
            ' than 8 degrees off the bearing to the contact point. The predock point and the
            ' contact point are offset from tmcDock along intDockOrientation with opposite signs,
            ' so the two heading tests aim along the same line.
            Do While Not (boolStop Or boolShutDown Or ftnIAmLost(tbpBotPose)) And _
                    (ftnDistanceBetweenLocations(tbpBotPose.Location, ftnPreDockLocation) > ftnInchesToMapUnits(3) Or _
                    Math.Abs(ftnAngleDifference(tbpBotPose.Orientation, sngOrientationNearPreDock)) > 12 Or _
                    Math.Abs(ftnAngleDifference(tbpBotPose.Orientation, ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation))) > 8)
                subDoEventsIfMainThread()
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, Now & "    --------------------------  PreDocking Adjustment  ----------------------- ")
                'Use TurnBack only if Bot is facing away from the Target
                intBearingToPossibleMapLocation = ftnP1ToP2Angle(tbpBotPose.Location, ftnPreDockLocation)
                Dim sngDistanceToPreDock As Single = ftnDistanceBetweenLocations(tbpBotPose.Location, ftnPreDockLocation)
                'Use TurnBack only if target is behind the bot & more than 3 inches away & less than 12 inches away
                tbpBotPoseClone = tbpBotPose
                ' The target counts as behind when the wrapped difference exceeds 135 degrees
                ' either way, for example bearing 10 and heading 200 differ by 170. Only at 3 to
                ' 12 inches is the short distance reversed instead of turning round.
                If Math.Abs(ftnConvertTo180(intBearingToPossibleMapLocation - tbpBotPose.Orientation)) > 135 And _
                        sngDistanceToPreDock > ftnInchesToMapUnits(3) And _
                        sngDistanceToPreDock < ftnInchesToMapUnits(12) Then
                    frmDebug.subWriteLogs(Color.Red, Now & " ***** Turn and Backup: . ***************************")
                    ' The clone's heading is the bearing minus 180 so the rear of the bot faces
                    ' the predock point.
                    tbpBotPoseClone.Orientation = ftnConvertTo360(intBearingToPossibleMapLocation - 180)
                    If Math.Abs(ftnConvertTo180(intBearingToPossibleMapLocation - tbpBotPose.Orientation)) > 4 Then
                        tbpBotPose = ftnBotTurn(tbpBotPose, True, tbpBotPoseClone)
                    End If
                    ' Above 560 the pose is localized again and the turn repeated, this time with
                    ' the second argument False instead of True.
                    If ftnPoseUncertaintyFactor(tbpBotPose) > 560 Then    'test uncertainty angle large, low confidence in localization so recalibrate
                        tbpBotPose = ftnLocalize_Top(tbpBotPose)
                        If Math.Abs(ftnConvertTo180(intBearingToPossibleMapLocation - tbpBotPose.Orientation)) > 4 Then
                            tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpBotPoseClone)
                        End If
                    End If

                    'Back to the Predock location
                    subPostDockingMovement()
                    ' The clone is refreshed from the post-turn pose so only its Location changes
                    ' before ftnBotFwd.
                    tbpBotPoseClone = tbpBotPose
                    tbpBotPoseClone.Location = ftnPreDockLocation()
                    tbpBotPose = ftnBotFwd(tbpBotPose, tbpBotPoseClone)

                    'Get closer to the predock location and orientation
                ElseIf sngDistanceToPreDock > ftnInchesToMapUnits(3) Then    'Bot is too far from the dock
                    'Rough positioning, 
                    intBearingToPossibleMapLocation = ftnP1ToP2Angle(tbpBotPose.Location, ftnPreDockLocation)    ' to calculate the shortest path traversable from tbpBotPose to tmcPoint
                    ' Turns toward the predock point only if more than 5 degrees off, then drives
                    ' to it.
                    tbpBotPoseClone.Orientation = intBearingToPossibleMapLocation
                    If Math.Abs(ftnConvertTo180(intBearingToPossibleMapLocation - tbpBotPose.Orientation)) > 5 Then
                        tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpBotPoseClone)
                    End If
                    subPostDockingMovement()
                    tbpBotPoseClone.Location = ftnPreDockLocation()
                    tbpBotPose = ftnBotFwd(tbpBotPose, tbpBotPoseClone)
                ElseIf Math.Abs(ftnAngleDifference(tbpBotPose.Orientation, sngOrientationNearPreDock)) > 12 Then    'Bot too far off angle but at PreDock location so turn
                    tbpBotPoseClone = tbpBotPose
                    tbpBotPoseClone.Orientation = sngOrientationNearPreDock
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpBotPoseClone)
                ElseIf Math.Abs(ftnAngleDifference(tbpBotPose.Orientation, ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation))) > 8 Then    'Bot too far off angle but at PreDock location so turn
                    tbpBotPoseClone = tbpBotPose
                    tbpBotPoseClone.Orientation = ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpBotPoseClone)
                Else    'In the predock location and orientation, move in strait to contact
                    intBearingToPossibleMapLocation = ftnP1ToP2Angle(tbpBotPose.Location, ftnPreDockLocation)    ' to calculate the shortest path traversable from tbpBotPose to tmcPoint
                    tbpBotPoseClone.Orientation = intBearingToPossibleMapLocation
                    If Math.Abs(ftnConvertTo180(intBearingToPossibleMapLocation - tbpBotPose.Orientation)) > 5 Then
                        tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpBotPoseClone)
                    End If
                    subPostDockingMovement()
                    tbpBotPoseClone.Location = ftnPreDockLocation()
                    tbpBotPose = ftnBotFwd(tbpBotPose, tbpBotPoseClone)
                End If
                ' Each movement is followed by subPostDockingMovement, which pauses a second and
                ' checks for a collision before the next step.
                subPostDockingMovement()
                'If Bot orientation is off facing the docking contact location then Turn while at the PreDock location to face the docking contact location
                If Not boolStop And Math.Abs(ftnConvertTo180(ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation) - tbpBotPose.Orientation)) > 4 Then
                    tbpBotPoseClone = tbpBotPose
                    tbpBotPoseClone.Orientation = ftnConvertTo180(ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation))
                    tbpBotPose = ftnBotTurn(tbpBotPose, True, tbpBotPoseClone)
                End If
                subPostDockingMovement()
                tbpBotPose = ftnLocalize_Top(tbpBotPose)
                subDoEventsIfMainThread()
            Loop
            boolEnableLocalizationWhileMoving = boolOrignalBoolEnableLocalizationWhileMoving  'Restore original setting
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subPreDockAdjust")
        End Try
    End Sub
    '*****   ftnDockMakeContact   *********************************************************************************************************************************************   ftnDockMakeContact
    Public Function ftnDockMakeContact() As Boolean
        Dim boolDockSuccess, boolOrignalBoolEnableLocalizationWhileMoving As Boolean
        Dim sngBotBatteryBeforeDocking As Single
        Dim tbpBotPoseDockContact As typeBotPose
        Dim intDockingRetryCount As Integer

        Try
            If Not boolStop And Not boolShutDown Then
                boolDockSuccess = False
                boolOrignalBoolEnableLocalizationWhileMoving = boolEnableLocalizationWhileMoving
                ' The baseline voltage is read before the approach; ftnDocked later needs a rise
                ' of more than 1.5% above it.
                sngBotBatteryBeforeDocking = ftnGetBatteryPreDock()
                boolEnableLocalizationWhileMoving = False             'Turn this off to prevent compound localizations while traveling
                subDoEventsIfMainThread()

                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, "    ")
                frmDebug.subWriteLogs(Color.Black, Now & "    --------  Final Docking Sequence  --------- ")
                ' Check for proper Bot Orientation at predock location, Turn to the proper orientation then drive straight in
                tbpBotPoseDockContact = tbpBotPose
                ' The contact pose starts as the current pose with its heading set toward the
                ' contact point.
                tbpBotPoseDockContact.Orientation = ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation)
                If boolDockBackIn And Not boolStop And Not boolPause Then
                    ' Backing in, the bot turns its rear to the contact point; if the rear is then
                    ' within 15 degrees of that bearing, the target is set behind the bot at its
                    ' distance to tmcDock plus five inches, so the drive runs past the dock
                    ' position and presses into the charger. If the check fails, the target keeps
                    ' the location copied before the turn.
                    tbpBotPoseDockContact.Orientation = ftnConvertTo360(tbpBotPoseDockContact.Orientation + 180)
                    tbpBotPose = ftnBotTurn(tbpBotPose, True, tbpBotPoseDockContact)
                    subPostDockingMovement()

                    If Math.Abs(ftnAngleDifference(ftnConvertTo360(tbpBotPose.Orientation + 180), ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation))) < 15 Then   'look for potential docking contact
                        tbpBotPoseDockContact = tbpBotPose
                        tbpBotPoseDockContact.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, _
                                                                    ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDock) + sngFiveInches)
                    End If
                ElseIf Not boolStop And Not boolPause Then
                    tbpBotPose = ftnBotTurn(tbpBotPose, True, tbpBotPoseDockContact)
                    subPostDockingMovement()

                    ' Nose in uses a tighter 10 degree tolerance and a target ahead of the bot,
                    ' again at the distance to tmcDock plus five inches.
                    If Math.Abs(ftnAngleDifference(tbpBotPose.Orientation, ftnP1ToP2Angle(tbpBotPose.Location, ftnDockContactLocation))) < 10 Then   'look for potential docking contact
                        tbpBotPoseDockContact = tbpBotPose
                        tbpBotPoseDockContact.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, _
                                                                    ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDock) + ftnInchesToMapUnits(5))
                    End If
                End If

                'Done with PreDocking movements and adjustments, get ready to do final docking move
                If boolER1Selected Then
                    ' On the ER1 the speed is capped at 15 and moving power reduced to 50 for the
                    ' final approach; both are set back to sngBotLinearVelocity and 80 afterwards.
                    ftnER1_Communicate("set linear velocity " & Math.Min(sngBotLinearVelocity, 15), "OK", 1000)
                    ftnER1_Communicate("set power moving 50", "OK", 1000)
                End If
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpBotPoseDockContact)
                intDrivingSequenceNumber += 1

                ' Simulation counts as success with no voltage check.
                If boolSimulatedMovement Then 'sim mode
                    boolDockSuccess = True
                ElseIf Not boolStop And Not boolShutDown And Not boolPause Then
                    ' After a 4 s settle the voltage is checked up to 12 times, one second apart,
                    ' so a real dock is judged within about 16 s; a stop, pause or shutdown ends
                    ' the checks early.
                    subWait(4000)
                    intDockingRetryCount = 0
                    Do While intDockingRetryCount < 12 And Not boolDockSuccess And Not boolShutDown And Not boolStop And Not boolPause
                        intDockingRetryCount += 1
                        subWait(1000)
                        boolDockSuccess = ftnDocked(sngBotBatteryBeforeDocking)
                        If boolDebugDock Then
                            frmDebug.subWriteLogs(Color.Black, Now & " >DOCKING CHECK: sngBotBatteryPreDock: " & sngBotBatteryBeforeDocking & "    sngBotBatteryVoltage: " & sngBotBatteryVoltage)
                        End If
                    Loop
                    If Not boolDockSuccess Then
                        frmDebug.subWriteLogs(Color.Black, Now & " >DOCKING FAILED: sngBotBatteryPreDock: " & sngBotBatteryBeforeDocking & "    sngBotBatteryVoltage: " & sngBotBatteryVoltage)
                    End If
                End If

                boolEnableLocalizationWhileMoving = boolOrignalBoolEnableLocalizationWhileMoving
                If boolER1Selected Then
                    ftnER1_Communicate("set linear velocity " & sngBotLinearVelocity, "OK", 1000)
                    ftnER1_Communicate("set power moving 80", "OK", 1000)
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnDockMakeContact")
        End Try
        ' When stopped or shut down at entry, nothing moves and False is returned.
        Return boolDockSuccess
    End Function
    '*****   subPostDockingMovement   ****************************************************************************************************************************************   subPostDockingMovement
    Public Sub subPostDockingMovement()

        ' Skipped in simulation or when stopped; otherwise it waits a second, checks for a
        ' collision and recovers from one, advances the driving sequence number and honors a
        ' pause.
        If Not boolSimulatedMovement And Not boolStop Then
            subWait(1000)    'Hopefully this will reduce the chance of a false collision detection
            boolCollisionDetected = ftnCheckForCollision()
            If boolCollisionDetected Then  'ER1 failed to detect a collision with its contact sensors so make sure we are OK
                tbpBotPose = ftnCollisionRecovery(tbpBotPose)
            End If
            intDrivingSequenceNumber += 1
            subCheckForPause()
        End If
    End Sub
    '*****   ftnPreDockLocation   ********************************************************************************************************************************************   ftnPreDockLocation
    Public Function ftnPreDockLocation() As typeMapCoordinate
        'Calculates the coordinates of a point 2 dock lengths from the chargers posterior side along its centerline
        If boolDockBackIn Then
            ' Backing in, the predock point is 9 inches along intDockOrientation from tmcDock;
            ' nose in, it is 9 inches the opposite way.
            Return ftnLocationFromLocation(tmcDock, intDockOrientation, ftnInchesToMapUnits(9))    '2 dock lengths so that the Bot passes in front of the chargers IR LEDs
        Else
            Return ftnLocationFromLocation(tmcDock, intDockOrientation, -ftnInchesToMapUnits(9))    '2 dock lengths so that the Bot passes in front of the chargers IR LEDs
        End If
    End Function
    '*****   ftnDockContactLocation   ****************************************************************************************************************************************   ftnDockContactLocation
    Public Function ftnDockContactLocation() As typeMapCoordinate
        'Calculates the coordinates of a point at Bot rotational radius from the chargers posterior side along its centerline
        If boolDockBackIn Then
            ' The contact point is one bot radius from tmcDock on the side opposite the predock
            ' point, so driving from predock toward it passes over tmcDock.
            Return ftnLocationFromLocation(tmcDock, intDockOrientation, -sngBotRadius)   'Bot will be against the charger
        Else
            Return ftnLocationFromLocation(tmcDock, intDockOrientation, sngBotRadius)   'Bot will be against the charger
        End If
    End Function
    '*****   ftnDocked   *****************************************************************************************************************************************************************   ftnDocked
    Public Function ftnDocked(ByVal sngBotBatteryPreDock As Single) As Boolean

        On Error Resume Next
        If boolSimulatedMovement Then
            Return True
        End If

        ' When stopped or shutting down the function falls through and returns the Boolean
        ' default, False.
        If Not boolStop And Not boolShutDown Then
            ftnSendCommand("battery")
            ' Docked means the voltage exceeds the baseline by more than 1.5%: with 12.0 V before
            ' docking, only a reading above 12.18 V counts.
            Return sngBotBatteryVoltage > (sngBotBatteryPreDock * 1.015)
        End If
    End Function
#End Region

End Class
End Namespace
