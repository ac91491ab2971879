Namespace TorreRio
Partial Public Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    Public Sub subButtonGui()

        ' A Fixed3D border marks the mode that is currently active.
        If boolStop Then
            picStop.BorderStyle = BorderStyle.Fixed3D
        Else
            picStop.BorderStyle = BorderStyle.None
        End If

        If boolPlaceBot Then
            picBot.BorderStyle = BorderStyle.Fixed3D
        Else
            picBot.BorderStyle = BorderStyle.None
        End If

        If boolPlaceDestination Then
            picDestination.BorderStyle = BorderStyle.Fixed3D
        Else
            picDestination.BorderStyle = BorderStyle.None
        End If

        If boolPause Then
            picPause.BorderStyle = BorderStyle.Fixed3D
        Else
            picPause.BorderStyle = BorderStyle.None
        End If

    End Sub
    Public Sub subPathGUI()
        ' The path is drawn once per drive. The flag is cleared when driving stops, so the next
        ' drive draws its path again. Starting a drive also leaves destination-placing mode.
        If boolDrivingToDestination And Not (boolPathDisplayed) Then
            subShowPath(tmcDestination)
            boolPlaceDestination = False
            boolPathDisplayed = True
        ElseIf Not boolDrivingToDestination Then
            boolPathDisplayed = False
        End If
    End Sub

    Public Sub subRBPFGUI()
        Dim i As Integer

        If tmiMoveInfo.boolBotIsMoving = False And boolSimulatedMovement = False Then
            ' Draws particles 0 to 31, so tbpParticlePose must hold at least 32 entries. They are
            ' drawn only while the bot is stationary and movement is not simulated.
            For i = 0 To 31
                subDrawMapPixel(tbpParticlePose(i).Location.X, tbpParticlePose(i).Location.Y, Color.CornflowerBlue)
            Next
        End If
    End Sub
    Public Sub subLmGUI()
        subDrawLandMark()
        ' The index comes straight from the landmark editor's up/down control, so its value must
        ' lie within tlmLandMarkArray. The region is stored in map cells and scaled by sngZoom to
        ' pixels. It is drawn with CreateGraphics, so the next repaint erases it.
        myMap.CreateGraphics.DrawRectangle(Pens.CornflowerBlue, tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.X * sngZoom, tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Y * sngZoom, tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Width * sngZoom, tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Height * sngZoom)
    End Sub
    Public Sub subVectorGUI()
        'Update Laser Scan Vector lines on the Robot Map 
        If (boolLocalizationInProgress And tmiMoveInfo.boolBotIsMoving = False Or classScanner.chkContinuous.Checked) AndAlso ftnScannerConnected() Then
            subDrawScanVectors(tbpBotPose, boolShowGreenVectors)
        End If
        If boolLocalizationInProgress = False AndAlso boolShowGreenVectors = True Then
            If tmiMoveInfo.boolBotIsMoving = False Then
                subDrawScanVectors(tbpBotPose, boolShowGreenVectors)
            End If
            ' A timestamp older than 1000 ms is restarted here, so the check below then sees about
            ' 0 ms and the green vectors stay up for roughly another 500 ms. The flag is cleared
            ' only on a call that falls between 500 and 1000 ms after the stamp.
            If Now.Subtract(timeShowGreenVectors).TotalMilliseconds > 1000 Then
                timeShowGreenVectors = Now
            End If
            If Now.Subtract(timeShowGreenVectors).TotalMilliseconds > 500 Then
                boolShowGreenVectors = False
            End If
        End If


    End Sub
    Public Sub subUpdateStatusLine()

        Dim sngTemp As Single
        Dim stbStatusLine As System.Text.StringBuilder

        'Laptop Battery Voltage 
        sngTemp = ftnLaptopBatteryPercent()
        If sngTemp <> 999 Then
            strStatusLaptopVoltage = "Laptop: " & sngTemp.ToString & "%"
        End If

        'Rcc Connected
        booRccConnected = boolEnableRcc And classRccClient.Connected

        'Communications      
        strStatusCommunications = "Comms: "
        If boolBotConnected = True Then strStatusCommunications = strStatusCommunications + "Bot "
        If boolKinectConnected = True Then strStatusCommunications = strStatusCommunications & "Kinect "
        If boolURGConnected = True Then strStatusCommunications = strStatusCommunications & "URG04 "
        If frmArm.boolArmConnected = True Then strStatusCommunications = strStatusCommunications & "Arm "
        If booRccConnected = True Then strStatusCommunications = strStatusCommunications & "RCC "

        If classAPI1Server.Connected = True Then strStatusCommunications = strStatusCommunications & "API1 "
        If classAPI2Server.Connected = True Then strStatusCommunications = strStatusCommunications & "API2 "

        stbStatusLine = New System.Text.StringBuilder(strStatusDriving)
        ' Fixed-column layout: each field is padded with spaces and then cut back to its column,
        ' so later fields start at 40, 70, 85, 105 and 120 whatever the earlier text length. Each
        ' run of padding is at least as long as the gap to the next column, so the Remove count is
        ' never negative. For example, a 10-character driving status padded by 45 reaches 55 and
        ' is cut to 40; a 60-character one is truncated to 40.
        Dim result As Short = stbStatusLine.EnsureCapacity(191)
        stbStatusLine.Append("                                             ")
        stbStatusLine.Remove(40, stbStatusLine.Length - 40)
        stbStatusLine.Append(strStatusCommunications)
        stbStatusLine.Append("                                   ")
        stbStatusLine.Remove(70, stbStatusLine.Length - 70)
        stbStatusLine.Append(strStatusBotVoltage)
        stbStatusLine.Append("                 ")
        stbStatusLine.Remove(85, stbStatusLine.Length - 85)
        stbStatusLine.Append(strStatusLaptopVoltage)
        stbStatusLine.Append("                         ")
        stbStatusLine.Remove(105, stbStatusLine.Length - 105)
        stbStatusLine.Append(strStatusMouseCoordinates)
        stbStatusLine.Append("                    ")
        stbStatusLine.Remove(120, stbStatusLine.Length - 120)
        stbStatusLine.Append(strStatusMapContents)

        StatusDriving.Text = stbStatusLine.ToString
    End Sub
    ''' <summary>
    ''' Also called from the Tools menu, so labels and values are refreshed each time either menu
    ''' opens.
    ''' </summary>
    Private Sub subConfigureMenu() Handles mnuConfigure.Click
        Try
            'Bot Select
            'Display avaialble Bots on the top menu  HERO and ER1, with most recently connected
            'Enable menu options based on which bot is attached
            If boolER1Selected Or boolGBotSelected Then
                mnuAngularVelocity.Visible = True
                mnuAngularAcceleration.Visible = True
                mnuVelocity.Visible = True
                mnuBotAcceleration.Visible = True
                mnuBotDiameter.Visible = True
                If boolER1Selected Then
                    mnuBotSelect.Text = "Bot Select                   (ER1)"
                Else
                    mnuBotSelect.Text = "Bot Select                   (GBot)"
                End If
                mnuSteeringBiasCorrection.Visible = False
                mnuDistanceCompensation.Visible = False
                mnuPowerMoving.Visible = True
                mnuPowerStopped.Visible = True
                mnuSLAM.Visible = True
                ' ER1 and GBot hide the COM port item and Hero shows it. With no bot selected,
                ' items not listed in the Else branch keep their last visibility.
                mnuBotComPort.Visible = False
                mnuWheelSeparation.Visible = True
                mnuEnableBumperSwitches.Visible = True
            ElseIf boolHeroSelected Then
                mnuAngularVelocity.Visible = False
                mnuAngularAcceleration.Visible = False
                mnuBotComPort.Visible = True
                mnuVelocity.Visible = False
                mnuBotAcceleration.Visible = False
                mnuBotDiameter.Visible = False
                mnuBotSelect.Text = "Bot Select                   (Hero)"
                mnuDistanceCompensation.Visible = True
                mnuSteeringBiasCorrection.Visible = True
                mnuPowerMoving.Visible = False
                mnuPowerStopped.Visible = False
                mnuSLAM.Visible = False
                mnuBotComPort.Visible = True
                mnuWheelSeparation.Visible = False
                mnuEnableBumperSwitches.Visible = False
            Else
                mnuBotSelect.Text = "Bot Select                   "
                mnuSteeringBiasCorrection.Visible = False
                mnuPowerMoving.Visible = False
                mnuPowerStopped.Visible = False
                mnuDistanceCompensation.Visible = False
            End If
            'Bot Com Ports   
            mnuBotComPort.Text = "Bot Com Port           (" & strBotComName & ")"

            mnuHero.Checked = boolHeroSelected
            mnuER1.Checked = boolER1Selected


            mnuGBot.Checked = boolGBotSelected

            If boolBotConnected And boolGBotSelected Then
                ' GBot uses two serial ports and both are shown.
                mnuGBot.Text = "GBot    (" & comGBot1.PortName & ", " & comGBot2.PortName & ")"
            Else
                mnuGBot.Text = "GBot"
            End If

            If boolBotConnected And boolER1Selected Then
                mnuER1.Text = "ER1          (" & comBot.PortName & ")"
            Else
                mnuER1.Text = "ER1"
            End If


            'Digital Camera
            mnuFaceRecognition.Checked = boolEnableFaceRecognition
            mnuVideo.Checked = boolEnableVideo
            mnuArmControl.Checked = frmArm.boolEnableArm

            'Dock
            mnuDock.Checked = boolDock

            'Wheel Separation
            mnuWheelSeparation.Text = "Wheel Separation           (" & sngBotWheelSeparation.ToString & ")"


            'Simulated Movement
            mnuSimulatedMovement.Checked = boolSimulatedMovement

            'Guard Mode
            mnuGuardMode.Checked = boolGuardMode

            'Mute
            mnuMute.Checked = boolMute
            mnuLogFileEnable.Checked = boolLogFileEnable

            mnuHero.Checked = boolHeroSelected

            'Enable Bumper Switches - ER1
            mnuEnableBumperSwitches.Checked = boolEnableBumperSwitches_ER1

            mnuBotPose.Text = "Pose                      (" & tbpBotPose.Location.X & ", " & tbpBotPose.Location.Y & "    " & tbpBotPose.Orientation & ")"
            mnuBotDiameter.Text = "Bot Diameter                (" & sngBotDiameter & ")"
            mnuBotAcceleration.Text = "Acceleration                  (" & sngBotLinearAcceleration & ")"
            mnuVelocity.Text = "Velocity                          (" & sngBotLinearVelocityPlanned & ")"
            mnuAngularVelocity.Text = "Angular Velocity             (" & sngBotAngularVelocity & ")"
            mnuAngularAcceleration.Text = "Angular Acceleration      (" & sngBotAngularAcceleration & ")"
            mnuSteeringBiasCorrection.Text = "Steering Bias Correction      (" & sngSteeringBiasOffsetCorrection & ")"
            mnuPowerMoving.Text = "Power Moving            (" & intPowerMoving & ")"
            mnuPowerStopped.Text = "Power Stopped            (" & intPowerStopped & ")"


        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subConfigure_Click :  " & ex.ToString)
        End Try

    End Sub

    Private Sub mnuTools_Click(sender As Object, e As EventArgs) Handles mnuTools.Click
        subConfigureMenu()
    End Sub
    Public Sub subSizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Try
            ' The map is rescaled only while the left button is held, as when dragging the form
            ' border. Other size changes leave zoom and map size as they are.
            If MouseButtons = MouseButtons.Left Then
                subResizeMap()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subSizeChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub subResizeMap()
        Try
            If Me.WindowState <> FormWindowState.Minimized Then
                ' Zoom fits the map height into the window less 150 pixels. For example, a
                ' 950-pixel form and a 400-cell map give zoom 2, an 800-pixel-high map, and a form
                ' 80 pixels wider than the map.
                sngZoom = (Me.Height - 150) / intMapHeight

                myMap.Height = sngZoom * intMapHeight
                myMap.Width = sngZoom * intMapWidth

                Me.Width = myMap.Width + 80

                If Me.Width > Screen.PrimaryScreen.Bounds.Width Then Me.Width = Screen.PrimaryScreen.Bounds.Width
                If Me.Height > Screen.PrimaryScreen.Bounds.Height Then Me.Height = Screen.PrimaryScreen.Bounds.Height
            End If

            ' Runs after sngZoom changes, including when the form is minimized and zoom keeps its
            ' old value.
            subRecalculateVariables()

            Me.Refresh()
            myMap.Refresh()
            myMap.Focus()
            Application.DoEvents()
            ' The path is drawn again after the refreshes above so the repaint does not leave it
            ' missing.
            If boolDrivingToDestination Then subShowPath(tmcDestination)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subResizeMap :  " & ex.ToString)
        End Try
    End Sub

    Sub myMapNouseDown(sender As Object, e As MouseEventArgs) Handles myMap.MouseDown
        'Set new BOT location, set new Destination, or display last Map location selected
        Dim tmcMapTempLocation As typeMapCoordinate

        Try


            'Map position selected
            tmcMapTempLocation = ftnMouseToMapPosition()

            'Mouse Down
            boolMouseDown = e.Button = MouseButtons.Left

            'Right mouse Down
            If e.Button = MouseButtons.Right Then
                'Right mouse context menu
                boolMouseDown = False
                ' The context menu opens at the screen mouse position. boolMouseDown is cleared so
                ' the move handler does not treat the right button as a drag.
                MapContextMenu.Visible = True
                MapContextMenu.Left = MousePosition.X
                MapContextMenu.Top = MousePosition.Y

            ElseIf boolPlaceBot And boolMouseDown Then
                'Bot Button selected (Cell has to have a distance from a wall)
                'Left Button has to be pushed and up 
                If ((CStr(MouseButtons) & MouseButtons.Left) <> MouseButtons.Left) And intDistanceFromWallSquaredArray(intBestParticle, tmcMapTempLocation.X, tmcMapTempLocation.Y) > sngBotRadiusSquared Then
                    frmDebug.subWriteLogs(vbNewLine & vbNewLine & vbNewLine & " ******************************************************************************************" & vbNewLine)
                    frmDebug.subWriteLogs(" ************  New Bot Location selected: Location = " & tmcMapTempLocation.X & ", " & tmcMapTempLocation.Y & vbNewLine)
                    ' The particle shift is the difference between the new and old location, so it
                    ' must run before tbpBotPose.Location is overwritten.
                    subChangeParticlePose(tmcMapTempLocation.X - tbpBotPose.Location.X, tmcMapTempLocation.Y - tbpBotPose.Location.Y, 0)
                    tbpBotPose.Location = tmcMapTempLocation
                    ' In SLAM mode the existing particles are kept, shifted above, and are not
                    ' re-created.
                    If boolSlam = False Then subInitParticles(tbpBotPose)
                    boolDocked = ftnMapLocationsEqual(tbpBotPose.Location, tmcDock)

                    boolPlacementActive = True 'Movement of object on map is now active

                End If
            ElseIf boolPlaceDestination And boolMouseDown Then
                'Collect coordinate location
                tmcDestination = tmcMapTempLocation
            ElseIf frmLandMarkEdit.Visible And frmLandMarkEdit.boolLocationFocused And boolMouseDown Then
                'Landmark Location button is selected
                'Collect coordinate location
                tmcMapTempLocation = ftnMouseToMapPosition()
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkLocation.X = tmcMapTempLocation.X
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkLocation.Y = tmcMapTempLocation.Y
            ElseIf frmArm.Visible = True And frmArm.boolLocationFocused And boolMouseDown Then
                'Arm object location button is selected
                'Collect coordinate location
                tmcMapTempLocation = ftnMouseToMapPosition()
                frmArm.subUpdateObjectLocation(tmcMapTempLocation)
            ElseIf frmLandMarkEdit.Visible And frmLandMarkEdit.boolValidtyRegionFocused And boolMouseDown Then
                'Landmark validty region button is clicked
                'Collect coordinate location
                'Save location as partial rectanle that is constructed as user drags the mouse
                'rectngle is completed on mouse up
                tmcMouseDown = ftnMouseToMapPosition()

            End If

            boolPlacementActive = (CStr(MouseButtons) & MouseButtons.Left) <> MouseButtons.Left

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in myMapNouseDown :  " & ex.ToString)
        End Try
    End Sub

    Sub myMapNouseUp(sender As Object, e As MouseEventArgs) Handles myMap.MouseUp
        'Drive to destination if one was selected - on mouse up for ability to change your mind midway and drag to new target
        Try
            If boolPlaceDestination Then
                'Drive to new destination selected
                tmcDestination = ftnMouseToMapPosition()
                Me.Refresh()

                'On new thread, so rest of program is not held up
                Dim t As New System.Threading.Thread(AddressOf ftnDriveToUserChosenDestination)
                t.Start()

            ElseIf boolPlaceBot AndAlso intDistanceFromWallSquaredArray(intBestParticle, ftnMouseToMapPosition.X, ftnMouseToMapPosition.Y) > sngBotRadiusSquared Then
                'reset position to stopped position (as on mouse down, only a cell clear of the walls)
                tbpBotPose.Location = ftnMouseToMapPosition()
                Me.Refresh()

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in myMapNouseUp :  " & ex.ToString)
        End Try
    End Sub

    Sub myMap_MouseMove(sender As Object, e As MouseEventArgs) Handles myMap.MouseMove

        Dim tmcMapTempLocation As typeMapCoordinate

        Try

            ' Re-entry guard: a move event that arrives while the previous one is still running is
            ' dropped, not queued.
            If boolMap_MouseMoveBusy = False Then
                'Re-entry control (only executes if previous move action is complete)
                boolMap_MouseMoveBusy = True

                'Change mouse to wait cursor if we are localizing
                If boolLocalizationInProgress Then
                    Me.Cursor = Cursors.WaitCursor
                Else
                    Me.Cursor = Cursors.Arrow
                End If

                'Location of the mouse in map coordinates
                tmcMapTempLocation = ftnMouseToMapPosition()

                'Set focus to the map
                myMap.Select()

                'Display map coordinates of the mouse
                strStatusMouseCoordinates = tmcMapTempLocation.X.ToString("0000") & ", " & tmcMapTempLocation.Y.ToString("0000")
                strStatusMapContents = intPathArray(tmcMapTempLocation.X, tmcMapTempLocation.Y) _
                    & ", " & intDistanceFromWallSquaredArray(intBestParticle, tmcMapTempLocation.X, tmcMapTempLocation.Y).ToString _
                    & ", " & boolOccupiedCell(intBestParticle, tmcMapTempLocation.X, tmcMapTempLocation.Y).ToString

                'Mouse Down (if mouse is moved while the button is down, then ignore movement after the button is up)
                If e.Button <> MouseButtons.Left Then boolMouseDown = False

                If boolPlaceBot And boolMouseDown And boolPlacementActive Then
                    'Place new bot location (only if cell is a Zero value and has a distance from a wall)
                    If intDistanceFromWallSquaredArray(intBestParticle, tmcMapTempLocation.X, tmcMapTempLocation.Y) > sngBotRadiusSquared Then
                        tbpBotPose.Location = tmcMapTempLocation
                        If boolSlam = False Then subInitParticles(tbpBotPose)  'In slam mode Replace particles with new particles representing current pose and map
                        boolSettingsChanged = True
                    End If
                ElseIf boolPlaceDestination And boolMouseDown And boolPlacementActive Then
                    'Dragging Destination Icon
                    tmcDestination = tmcMapTempLocation
                ElseIf frmLandMarkEdit.Visible And boolMouseDown And frmLandMarkEdit.boolValidtyRegionFocused Then
                    'Landmark Valid location drag
                    subLMValidityRegion(tmcMouseDown)
                ElseIf frmLandMarkEdit.Visible And boolMouseDown And frmLandMarkEdit.boolLocationFocused Then
                    'Landmark Location button is clicked
                    'Collect coordinate location
                    tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkLocation.X = tmcMapTempLocation.X
                    tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkLocation.Y = tmcMapTempLocation.Y
                End If
                boolMap_MouseMoveBusy = False
            End If

        Catch ex As Exception
            boolMap_MouseMoveBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in myMap_MouseMove :  " & ex.ToString)
        End Try
    End Sub

    Sub subLMValidityRegion(ByVal tmcMouseDown As typeMapCoordinate)
        'Collect coordinate location - rectangle for search of validity
        Dim intRectangleWidth As Integer, intRectangleHeight As Integer
        Dim intRectangleLeft As Integer, intRectangleTop As Integer

        Try
            If boolPlaceDestination = False And boolPlaceBot = False And boolMouseDown And frmLandMarkEdit.Visible And frmLandMarkEdit.boolValidtyRegionFocused Then

                'build the rectangle from the top through the bottom and the left through the right
                If ftnMouseToMapPosition.Y >= tmcMouseDown.Y Then
                    intRectangleHeight = ftnMouseToMapPosition.Y - tmcMouseDown.Y
                    intRectangleTop = tmcMouseDown.Y
                Else
                    intRectangleHeight = tmcMouseDown.Y - ftnMouseToMapPosition.Y
                    intRectangleTop = ftnMouseToMapPosition.Y
                End If
                If ftnMouseToMapPosition.X >= tmcMouseDown.X Then
                    intRectangleWidth = ftnMouseToMapPosition.X - tmcMouseDown.X
                    intRectangleLeft = tmcMouseDown.X
                Else
                    intRectangleWidth = tmcMouseDown.X - ftnMouseToMapPosition.X
                    intRectangleLeft = ftnMouseToMapPosition.X
                End If

                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.X = intRectangleLeft
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Y = intRectangleTop
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Width = intRectangleWidth
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Height = intRectangleHeight

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subLMValidityRegion :  " & ex.ToString)
        End Try

    End Sub
    Private Sub updnOrientation_ValueChanged(sender As Object, e As EventArgs) Handles updnOrientation.ValueChanged

        Dim sngCorrection As Single

        Try
            If Me.InvokeRequired = False And updnOrientation.Focused And updnOrientation.Enabled Then
                'Orientation in degrees from up arrow and down arrow digit change
                'Loop guard on orientation change
                updnOrientation.Enabled = False

                'Resrict value to 360 degrees by rolling over
                updnOrientation.Value = ftnConvertTo360(Int(updnOrientation.Value))

                If tbpBotPose.Orientation <> CDec(updnOrientation.Value) Then

                    ' The difference is passed through ftnConvertTo180 before the particles are
                    ' rotated. Locations are not changed, only orientation.
                    sngCorrection = CShort(updnOrientation.Value) - tbpBotPose.Orientation
                    subChangeParticlePose(0, 0, ftnConvertTo180(sngCorrection))  'Only orientation correction occours here - no location correction is needed here

                    tbpBotPose.Orientation = CDec(updnOrientation.Value)
                    ' The starting pose of the current move is also updated so move calculations
                    ' use the new heading.
                    tmiMoveInfo.tbpStartingPose.Orientation = CDec(updnOrientation.Value)

                    frmDebug.subWriteLogs(" ************  New Bot Orientation selected:  = " & tbpBotPose.Orientation & " Degrees")

                End If

                'Loop guard on orientation change
                updnOrientation.Enabled = True
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in updnOrientation_ValueChanged :  " & ex.ToString)

            'Reset the the Up/Down control when an error occurs
            updnOrientation.Enabled = True  'Loop guard on orientation change
            ' Puts the control back to the pose's orientation so it does not keep a value that was
            ' never applied.
            updnOrientation.Value = ftnConvertTo360(tbpBotPose.Orientation)

        End Try
    End Sub
    ''' <summary>
    ''' Bound to DoubleClick, so a single click does not toggle pause. Each double-click flips the
    ''' flag, and only the pausing direction is logged.
    ''' </summary>
    Private Sub picPause_Click(sender As Object, e As EventArgs) Handles picPause.DoubleClick
        'Set the pause flag to stop all activity until the Pause Flag is set to false - As User
        On Error Resume Next
        boolPause = Not boolPause
        If boolPause Then frmDebug.subWriteLogs(CStr(Now) & "    >>>>  PAUSE button was pushed  >>> ")
    End Sub
    Private Function ftnMouseToMapPosition() As typeMapCoordinate
        'return the map coordinate location based on the current mouse screen location
        Try
            ' Converts screen pixels to map cells through the map's own client position, then
            ' divides by zoom. For example, with zoom 2, a mouse 400 pixels right of the map's
            ' left edge gives 200.
            Dim ptMouse As Point = myMap.PointToClient(MousePosition)
            ftnMouseToMapPosition.X = (ptMouse.X - myMap.Padding.Left) / sngZoom
            ftnMouseToMapPosition.Y = (ptMouse.Y - myMap.Padding.Top) / sngZoom

            'Check that the MouseLocation is inside array boundaries
            ftnMouseToMapPosition = ftnCheckMapArrayLimits(ftnMouseToMapPosition)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnMouseToMapPosition :  " & ex.ToString)
        End Try



    End Function
End Class
End Namespace
