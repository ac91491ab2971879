Imports System.Net

Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

    '*********************************************************************
    '
    ' Procedure:            mnuNewsURL_Click
    ' 
    ' Purpose:              Allows changing the News Feed
    '
    ' 
    '*********************************************************************
    Private Sub mnuNewsURL_Click(ByVal sender As System.Object,
                                 ByVal e As System.EventArgs) Handles mnuNewsURL.Click
        On Error Resume Next

        ' A non-empty reply is stored as entered. The current value is offered as the
        ' default.
        Dim strReply As String = InputBox("Enter the URL of a news feed ", " News URL", strNewsURL)
        If strReply <> "" Then
            strNewsURL = strReply
            boolSettingsChanged = True   'Flag user has changed something to be saved
        End If
        subRedraw(tbpBotPose)
        ' DoEvents lets the redraw and menu changes paint before the handler returns.
        Application.DoEvents()

    End Sub
    '*********************************************************************
    '
    ' Procedure:            mnuWeatherURL_Click
    ' 
    ' Purpose:              Allows changing the Weather Feed
    '
    '
    '*********************************************************************
    Private Sub mnuWeatherURL_Click(ByVal sender As System.Object,
                                    ByVal e As System.EventArgs) Handles mnuWeatherURL.Click
        On Error Resume Next

        ' A non-empty reply is stored as entered, in the same way as the news feed.
        Dim strReply As String = InputBox("Enter the URL of a Yahoo Weather feed. " _
        & " See http://weather.yahoo.com/ for the URL of your location. ", " Yahoo Weather URL", strWeatherURL)
        If strReply <> "" Then
            strWeatherURL = strReply
            boolSettingsChanged = True   'Flag user has changed something to be saved
        End If
        subRedraw(tbpBotPose)
        Application.DoEvents()

    End Sub

    '*********************************************************************
    '
    ' Procedure:            mnuPCVoice_Click
    ' 
    ' Purpose:              Toggles use of PC Voice 
    '
    '
    '*********************************************************************
    Private Sub mnuPCVoice_Click(ByVal sender As System.Object,
                                 ByVal e As System.EventArgs) Handles mnuPCVoice.Click
        On Error Resume Next

        ' The check mark is set from the flag so the menu and the setting always agree.
        boolPCVoice = Not boolPCVoice
        mnuPCVoice.Checked = boolPCVoice
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub


    '*********************************************************************
    '
    ' Procedure:            mnuBotPose_Click
    ' 
    ' Purpose:              Open the Bot Pose form and populate dialog with
    '                       current bot location to allow changes.
    '
    ' 
    '*********************************************************************
    Private Sub mnuBotPose_Click(ByVal sender As System.Object,
                                 ByVal e As System.EventArgs) Handles mnuBotPose.Click
        On Error Resume Next
        ' Assigning a NumericUpDown value outside its Minimum to Maximum range raises an error. On
        ' Error Resume Next then skips that field and keeps filling the rest.
        With frmPose
            .updnLocationX.Value = tbpBotPose.Location.X
            .updnLocationY.Value = tbpBotPose.Location.Y
            .updnUncertaintyX.Value = tbpBotPose.LocationUncertainty.X
            .updnUncertaintyY.Value = tbpBotPose.LocationUncertainty.Y
            .updnOrientation.Value = tbpBotPose.Orientation
            .updnOrientationUncertainty.Value = tbpBotPose.OrientationUncertainty
            .Visible = True

            .Focus()
        End With
        ' The redraw puts the main form's controls back to the current pose while the pose form is
        ' open.
        subRedraw(tbpBotPose) 'Still needed to set the controls back to the current pose
        Application.DoEvents()

    End Sub


    '*********************************************************************
    '
    ' Procedure:            mnuBotIP_Click
    ' 
    ' Purpose:              Offer option of changing the Bot IP Address
    '                       therefore allowing another bot to be controlled
    '
    '*********************************************************************
    Private Sub mnuBotIP_Click(ByVal sender As System.Object,
                               ByVal e As System.EventArgs) Handles mnuBotIP.Click
        On Error Resume Next

        ' The current address is offered as the default. An empty or invalid reply leaves the
        ' address unchanged, but the settings are still flagged as changed.
        Dim str As String = InputBox("Enter Bot IP Address in form 111.222.333.444", "IP Address", Convert.ToString(ipRobot_IPAddress)).Trim
        If str <> "" Then
            If ftnIsValidIP(str) = True Then
                ipRobot_IPAddress = IPAddress.Parse(str)
            End If
        End If
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)
        Application.DoEvents()

    End Sub

    '*********************************************************************
    '
    ' Procedure:            mnuEnableLocalizationWhileMovingToolStripMenuItem_Click
    ' 
    ' Purpose:              Enables localization while the bot is moving
    '
    '
    '*********************************************************************
    Private Sub mnuEnableLocalizationWhileMovingToolStripMenuItem_Click(ByVal sender As System.Object,
                                                                        ByVal e As System.EventArgs) Handles mnuEnableLocalizationWhileMoving.Click
        On Error Resume Next

        boolEnableLocalizationWhileMoving = Not boolEnableLocalizationWhileMoving
        mnuEnableLocalizationWhileMoving.Checked = boolEnableLocalizationWhileMoving
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)

    End Sub

    '*********************************************************************
    '
    ' Procedure:            mnuMidCourseCorrection_Click
    ' 
    ' Purpose:              Toggle the Mid Course Correction option on and off
    '
    '
    '*********************************************************************
    Private Sub mnuMidCourseCorrection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMidCourseCorrection.Click
        On Error Resume Next

        boolEnableMidCourseCorrection = Not boolEnableMidCourseCorrection
        mnuMidCourseCorrection.Checked = boolEnableMidCourseCorrection
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)
    End Sub

    '*********************************************************************
    '
    ' Procedure:            mnuXYMotion_Click
    ' 
    ' Purpose:              Toggle the XY Motion option on and off
    '
    '
    '*********************************************************************
    Private Sub mnuXYMotion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuXYMotion.Click
        On Error Resume Next

        boolEnableXY_Motion = Not boolEnableXY_Motion
        mnuXYMotion.Checked = boolEnableXY_Motion
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)
    End Sub

    '*********************************************************************
    '
    ' Procedure:            VoiceCommandEnableToolStripMenuItem_Click
    ' 
    ' Purpose:              Enable or disable voice command feature
    '
    ' Alerts:               None
    '
    ' Inputs:               (object)    sender
    '                       (EventArgs) e
    '
    ' Outputs:              None
    '
    ' Limitations:          None
    '                       
    '*********************************************************************
    Private Sub VoiceCommandEnableToolStripMenuItem_Click(ByVal sender As System.Object,
                                                          ByVal e As System.EventArgs) Handles mnuVoiceCommandEnable.Click

        On Error Resume Next

        ' The check mark is toggled first and the flag copied from it. The flag is therefore set
        ' before subSpeechEnableChange is called.
        mnuVoiceCommandEnable.Checked = Not mnuVoiceCommandEnable.Checked
        boolVoiceCommandEnable = mnuVoiceCommandEnable.Checked
        subSpeechEnableChange()
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)

    End Sub

    '*********************************************************************
    '
    ' Procedure:            mnuLogFileEnable_Click
    ' 
    ' Purpose:              Toggle the LogfileEnable
    '
    '*********************************************************************
    Private Sub mnuLogFileEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLogFileEnable.Click
        On Error Resume Next

        ' The flag follows the check mark, so both always hold the same value.
        mnuLogFileEnable.Checked = Not mnuLogFileEnable.Checked
        boolLogFileEnable = mnuLogFileEnable.Checked
        boolSettingsChanged = True   'Flag user has changed something to be saved
        subRedraw(tbpBotPose)
    End Sub

    '*********************************************************************
    '
    ' Procedure:            OpenToolStripButton_Click
    ' 
    ' Purpose:              Tie in the menu item for opening a map file
    '
    ' 
    '*********************************************************************
    Private Sub OpenToolStripButton_Click(ByVal sender As System.Object,
                                          ByVal e As System.EventArgs) Handles OpenToolStripButton.Click

        mnuOpenMap_Click(sender, e)
    End Sub

    '*********************************************************************
    '
    ' Procedure:            ContextMenuStrip1_Opening
    ' 
    ' Purpose:              Controls display of Context Menu
    '
    '
    '*********************************************************************
    Private Sub ContextMenuStrip1_Opening(ByVal sender As System.Object,
                                          ByVal e As System.ComponentModel.CancelEventArgs) Handles MapContextMenu.Opening

        MapContextMenu.Visible = True

    End Sub


    '*********************************************************************
    '
    ' Procedure:            mnuLocalizeContext_Click
    ' 
    ' Purpose:              Responds to the context menu item to begin localization
    '
    ' 
    '*********************************************************************
    Private Sub mnuLocalizeContext_Click(ByVal sender As System.Object,
                                         ByVal e As System.EventArgs) Handles mnuLocalizeContext.Click

        mnuLocalize_Click(sender, e)
    End Sub

    '*********************************************************************
    '
    ' Procedure:            mnuAbout_Click
    ' 
    ' Purpose:              Display the About and creds information
    '
    '
    '*********************************************************************
    Private Sub mnuAbout_Click(ByVal sender As System.Object,
                               ByVal e As System.EventArgs) Handles mnuAbout.Click

        AboutBox1.Visible = True

    End Sub

    '*********************************************************************
    '
    ' Procedure:            Form_KeyDown
    ' 
    ' Purpose:              Enables use of keyboard to manually control Bot
    '
    ' 
    '*********************************************************************
    Private Sub Form_KeyDown(ByVal sender As System.Object,
                             ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        On Error Resume Next

        boolStop = False  'Clear stop key
        ' Holding a key repeats KeyDown. Only the first press acts, because boolManualControl
        ' stays True until KeyUp. A press is also ignored while the previous send is still
        ' incomplete.
        If boolSend_Complete = True And Not boolManualControl Then
            subDoEventsIfMainThread()
            ' Any key clears the dock flags and starts manual control, even a key that matches
            ' none of the arrows below.
            boolManualControl = True
            boolDocked = False
            boolDock = False
            Dim tbpMoveTo As typeBotPose
            tbpMoveTo = tbpBotPose
            If e.KeyCode = Keys.Down Then
                frmDebug.subWriteLogs(Color.Purple, "))))))  Manual Control:  BACK")
                ' Moving back sends the bot toward a point sngMaxTravel away at 180 degrees from
                ' its estimated heading. Moving forward uses 0 degrees.
                tbpMoveTo.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, sngMaxTravel)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpMoveTo)
            End If
            If e.KeyCode = Keys.Up Then
                frmDebug.subWriteLogs(Color.Purple, "))))))  Manual Control:  FWD")
                tbpMoveTo.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, sngMaxTravel)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpMoveTo)
            End If
            If e.KeyCode = Keys.Right Then
                frmDebug.subWriteLogs(Color.Purple, "))))))  Manual Control:  TURN RIGHT")
                ' Each arrow press turns 135 degrees: right subtracts and left adds. For example,
                ' a heading of 90 becomes -45 before ftnConvertTo360 and the cast to Short.
                tbpMoveTo.Orientation = CType(ftnConvertTo360(CType((tbpMoveTo.Orientation - 135), Single)), Short)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpMoveTo)
            End If
            If e.KeyCode = Keys.Left Then
                frmDebug.subWriteLogs(Color.Purple, "))))))  Manual Control:  TURN LEFT")
                tbpMoveTo.Orientation = CType(ftnConvertTo360(CType((tbpMoveTo.Orientation + 135), Single)), Short)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpMoveTo)
            End If
        End If

    End Sub
    '*********************************************************************
    '
    ' Procedure:            Form_KeyUp
    ' 
    ' Purpose:              Enables use of keyboard to stop the Bot
    '                       from moving
    '
    ' 
    '*********************************************************************
    Private Sub Form_KeyUp(ByVal sender As System.Object,
                           ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        On Error Resume Next

        ' A stop is only sent for a manual move, and only when the bot is connected or a Turn or
        ' Fwd move is recorded.
        If boolManualControl = True And (boolBotConnected Or strTypeOfMove = "Turn" Or strTypeOfMove = "Fwd") Then
            tbpBotPose = ftnBotStop(tbpBotPose)
            subRedraw(tbpBotPose)
            strTypeOfMove = ""
        End If
        ' Manual control is released only after this wait. Key presses during the wait are ignored
        ' by KeyDown, and the collision flag is cleared only afterwards.
        subWait(1500)
        boolCollisionDetected = False
        boolManualControl = False
    End Sub



    '*********************************************************************
    '
    ' Procedure:            picBot_Click
    ' 
    ' Purpose:              Picture Click event for Bot Picture Box
    '
    ' 
    '*********************************************************************
    Private Sub picBot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picBot.Click

        ' Placing the bot and placing the destination are exclusive modes. Turning one on turns
        ' the other off, and a second click turns it off again.
        boolPlaceBot = Not boolPlaceBot
        If boolPlaceBot Then
            boolPlaceDestination = False
        End If
        subRedraw(tbpBotPose)

    End Sub
    '*********************************************************************
    '
    ' Procedure:            picDestination_Click
    ' 
    ' Purpose:              Picture Click event for Destination Picture Box
    '
    ' 
    '*********************************************************************
    Private Sub picDestination_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picDestination.Click

        ' This mirrors picBot_Click: turning destination placement on switches bot placement off.
        boolPlaceDestination = Not boolPlaceDestination
        If boolPlaceDestination Then
            boolPlaceBot = False
        End If
        subRedraw(tbpBotPose)

    End Sub


    '*********************************************************************
    '
    ' Procedure:            SaveToolStripButton_Click
    ' 
    ' Purpose:              Files the SaveToolStripButton to initiate the Save
    '                       Command.
    '
    ' 
    '*********************************************************************
    Private Sub SaveToolStripButton_Click(ByVal sender As System.Object,
                                          ByVal e As System.EventArgs) Handles SaveToolStripButton.MouseUp
        mnuSaveSettings_Click(sender, e)
    End Sub

    '*********************************************************************
    '
    ' Procedure:            StatusDriving_Click
    ' 
    ' Purpose:              Allow user simple method for Checking Status    
    '
    '*********************************************************************
    Private Sub StatusDriving_Click(ByVal sender As System.Object,
                                    ByVal e As System.EventArgs) Handles StatusDriving.Click
        On Error Resume Next

        ' A reply that is not a number gives 0. A reply above 255 fails in CByte, and the error is
        ' skipped. Either way switchFlags does not match any case below.
        Dim switchFlags As Byte

        ftnSendCommand("battery")
        'Get bumper status
        switchFlags = CByte(Val(ftnSendCommand("bumper")))
        ' Only the four codes below draw a bumper switch. Any other value, including 0, draws
        ' nothing.
        Select Case switchFlags
            Case 4
                subDrawBumperSwitch(tbpBotPose, 0) 'Center
            Case 6
                subDrawBumperSwitch(tbpBotPose, -45) 'Vector Left
            Case 5
                subDrawBumperSwitch(tbpBotPose, 45) 'Vector Right
            Case 3
                subDrawBumperSwitch(tbpBotPose, 180)  'Vector back
        End Select
    End Sub

    '*********************************************************************
    '
    ' Procedure:                mnuHelpContents_Click
    ' 
    ' Purpose:                  Opens the pdf file for Help Contents
    '
    ' Inputs:                   Basic stuff
    '
    ' Outputs:                  Opens pdf with associated program
    '****************************************************************************************************************
    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click
        ' The file name is relative, so it is looked up in the current working directory and
        ' opened by the program associated with PDF files.
        System.Diagnostics.Process.Start("TorreRio User Manual.pdf")

    End Sub

    '*********************************************************************
    '
    ' Procedure:                HelpToolStripButton_Click
    ' 
    ' Purpose:                  Opens the pdf file for Help Contents
    '
    ' Inputs:                   Basic stuff
    '
    ' Outputs:                  Opens pdf with associated program
    '****************************************************************************************************************
    Private Sub HelpToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripButton.Click
        ' This opens the same file, found and opened the same way as the Help Contents menu item.
        System.Diagnostics.Process.Start("TorreRio User Manual.pdf")

    End Sub

    '*********************************************************************
    '
    ' Procedure:            timerWatchDog_Tick
    ' 
    ' Purpose:              Check the voltage levels of the laptop and the bot
    '                       and initiate docking if voltage level becomes too low.
    '
    ' Programming Notes:    This also determines if the compass device
    '                       is attached
    '
    '*********************************************************************
    Private Sub timerWatchDog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerWatchDog.Tick
        'Handles elements that run periodically to facilitate a function
        'e.g.Battery monitoring in the event a Bot docking is needed
        'Note:  This timer is disabled during Localization.  Voltage monitoring is done
        'at the end of the Localization function

        Try

            ' The check only runs while the bot is standing still, no localization is running and
            ' the program is not shutting down. Otherwise the tick does nothing and the timer
            ' stays enabled.
            If boolBotIsMoving = False And boolLocalizationInProgress = False And boolShutDown = False Then
                ' The timer is switched off for the whole check so that another Tick cannot start
                ' while this one waits or starts docking. It is switched back on at the end of the
                ' block.
                timerWatchDog.Enabled = False
                subCheckForAPITimeout()  'Check if an API call did not complete in a timely manner
                ' The compass counts as attached when the spatial device reports at least one
                ' compass axis.
                boolCompassAttached = (frmSpatial.spatial.compassAxes.Count > 0)

                'Get bot voltage
                If strStatusBotVoltage = "   ??   " Or InStr(strStatusBotVoltage, "--") Then sngBotBatteryVoltage = sngDockTriggerBot   'Initialize battery voltage if it is not set
                ' The battery command is sent after the unknown-voltage check above, so each tick
                ' works from a fresh reading.
                ftnSendCommand("battery")
                'if both bot and laptop are above the dock trigger, then terminate.

                If boolDock = True Then
                    ' Docking is cancelled only once both levels are clearly above their triggers,
                    ' which stops it from flapping on and off around the threshold. For example,
                    ' with a bot trigger of 12.0 the voltage must exceed 12.6, and with a laptop
                    ' trigger of 20 the percent must exceed 22.
                    If sngBotBatteryVoltage > sngDockTriggerBot * 1.05 And sngLaptopBatteryPercent > intDockTriggerPC * 1.1 Then
                        boolDock = False
                    End If
                    'If the bot or laptop is below the trigger level, set it into motion
                ElseIf boolDock = False Then
                    ' One low source is enough to start docking. It can be the bot voltage or the
                    ' laptop percent.
                    If sngBotBatteryVoltage < sngDockTriggerBot Or sngLaptopBatteryPercent < intDockTriggerPC Then
                        ' An unknown bot voltage is set equal to the trigger, which is not below
                        ' it. Docking then depends on the laptop percent alone.
                        If strStatusBotVoltage = "   ??   " Then sngBotBatteryVoltage = sngDockTriggerBot
                        If boolBotIsMoving = False And (sngBotBatteryVoltage < sngDockTriggerBot Or sngLaptopBatteryPercent < intDockTriggerPC) Then
                            If boolBotIsMoving = False And (sngBotBatteryVoltage < sngDockTriggerBot Or sngLaptopBatteryPercent < intDockTriggerPC) Then
                                ' The levels are checked twice with a one second gap and a fresh
                                ' battery reading. A single low sample does not start docking.
                                subWait(1000)  'Double check it isn't just a temporary dip in the charge
                                'Get bot voltage
                                ftnSendCommand("battery")

                                If strStatusBotVoltage = "   ??   " Then sngBotBatteryVoltage = sngDockTriggerBot
                                ' The dock flag and the collision flag are tested again after the
                                ' wait, since either may have changed meanwhile. Docking never
                                ' starts while a collision is flagged.
                                If boolDock = False And boolCollisionDetected = False And (sngBotBatteryVoltage < sngDockTriggerBot Or sngLaptopBatteryPercent < intDockTriggerPC) Then
                                    mnuDock.Checked = True
                                    ' Leftover stop and pause flags are cleared before subDock
                                    ' runs.
                                    boolStop = False
                                    boolPause = False
                                    ' mnuDock is checked before subDock runs, so the menu shows
                                    ' docking as soon as it begins.
                                    frmDock.subDock()
                                End If
                            End If
                        End If
                    End If
                End If
                timerWatchDog.Enabled = True
            End If
        Catch ex As Exception

            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in timerWatchDog_Tick")
            timerWatchDog.Enabled = True
        End Try
    End Sub

    '*********************************************************************
    '
    ' Procedure:            subAPI_Redraw
    ' 
    ' Purpose:              It is called periodically by a timer within the API
    '                       to refresh the image on the map.
    '****************************************************************************************************************
    Public Sub subAPI_Redraw()
        On Error Resume Next

        'Call is made from the API and needs to be queued on frmTorreRio to avoid
        'possible inter-process interference
        If myMap.InvokeRequired Then
            Dim d As New DelegateevntAPI(AddressOf subAPI_Redraw)
            Me.Invoke(d)
            Exit Sub
        Else
            ' The redraw is skipped while a top menu is open or pressed, so it does not disturb
            ' the menu. It is also skipped while updnOrientation has focus, because a redraw
            ' resets the controls to the current pose and would overwrite the user's edit. Motion,
            ' simulated motion and driving to a destination skip it as well.
            If _
                    FileToolStripMenuItem1.Selected = False And Not FileToolStripMenuItem1.Pressed And
                    mnuConfigure.Selected = False And mnuTools.Selected = False And Not mnuTools.Pressed And
                    HelpToolStripMenuItem1.Selected = False And Not HelpToolStripMenuItem1.Pressed And Not updnOrientation.Focused _
                    And boolSimulatedMovement = False And boolBotIsMoving = False And boolDrivingToDestination = False Then
                subRedraw(tbpBotPose)
            End If
        End If
        System.Windows.Forms.Application.DoEvents()

    End Sub

End Class
End Namespace
