' Handles the main form's start-up, its map redraw and status line, and the mouse and zoom input
' on the map. subInitialize runs once when the form is first shown. It sets defaults, starts
' helper processes and links, halts the bot and finishes with a first subRedraw. subRedraw is the
' repaint path that most handlers end in: it sizes the map picture through subLoadImage, refreshes
' text through subUpdateAllText and subUpdateStatusLine, then draws the bot. The mouse handlers
' turn the cursor into a map coordinate, and mode flags pick what that coordinate changes: the bot
' pose, the destination or the landmark editor fields. boolMouseDown, set on press, is shared by
' the click, move and down handlers so that dragging can work.
Imports System.Text
Imports System.Math

Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Any exception abandons all remaining start-up steps. It is logged with its cause, and later
    ''' steps such as speech and the first redraw do not run.
    ''' </summary>
    Sub subInitialize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Try
            Dim i As Short
            frmDebug.subWriteLogs(Color.Red, "")
            frmDebug.subWriteLogs(Color.Red, Now() & " ************************ TORRERIO       (" & My.Application.Info.Version.ToString(3) & ")  ********************************")
            frmDebug.subWriteLogs(Color.Red, "")

            subGenerateTrigTable()

            ' UBound is inclusive, so every range finder gets the same maximum range of 80.
            For i = 0 To UBound(trfRangeFinders)
                trfRangeFinders(i).sngMaxRange = 80
            Next


            ' Only X is tested. A resolution whose X is non-zero keeps its Y as it is.
            If ticCameraResolution.X = 0 Then
                ticCameraResolution.X = 640
                ticCameraResolution.Y = 480
            End If
            ' The landmark editor's spinners are capped at the map image's pixel size. The map
            ' click handlers below assign mouse positions to UpDnLocX and UpDnLocY, and a
            ' NumericUpDown throws when given a Value above its Maximum.
            frmLandMarkEdit.UpDnLocX.Maximum = imgMap.Width
            frmLandMarkEdit.UpDnLocY.Maximum = imgMap.Height
            frmLandMarkEdit.UpDnValidX.Maximum = imgMap.Width
            frmLandMarkEdit.UpDnValidY.Maximum = imgMap.Height
            frmLandMarkEdit.UpDnValidWidth.Maximum = imgMap.Width
            frmLandMarkEdit.UpDnValidHeight.Maximum = imgMap.Height

            boolStop = False
            frmRangeFinder.Visible = False
            frmPose.Visible = False
            ' The debug and landmark windows get back their saved visibility. subRedraw writes
            ' these same flags back from the windows while the bot is idle.
            frmDebug.Visible = boolViewDebug
            frmLandMarkEdit.Visible = boolViewLM
            frmLM_Image.Visible = False

            frmRangeFinder.Visible = False

            boolRangersAreEnabled = frmRangeFinder.ftnRangersAreEnabled()

            tbpTargetPoseGlobal = tbpBotPose

            subEndImageRecognition()

            boolSettingsChanged = False

            ' GotAGlyph is launched only when it is enabled and ProcessesRunning reports zero for
            ' that name. The path is built from the process's current working directory, not from
            ' the executable's folder.
            If boolEnableGotAGlyph And ProcessesRunning("GotAGlyph") = 0 Then
                Process.Start(System.Environment.CurrentDirectory & "\GotAGlyph\GotAGlyph.exe", "")
            End If

            ' 60000 ms makes the watchdog tick once a minute.
            timerWatchDog.Interval = 60000
            timerWatchDog.Enabled = True

            frmCompass.Visible = False
            frmCompass.subCompassLoad(sender, e)

            subCalculateKinectBeamAngles()
            subCalculateKinectCoefficients()

            strTypeOfMove = ""

            ' The bot is told to stop before driving control is set up from the current pose.
            ' After that the glyph and LRCC links are queried, each with its own timeout, and a
            ' battery reading is requested.
            ftnSendCommand("stop")
            Call subInitializeDrivingControl(tbpBotPose)
            ftnGotAGlyph_Communicate("glyph", ">", 500)
            ftnLRCC_Communicate("events" & vbCrLf, "OK", 1000)
            ftnSendCommand("battery")

            AboutBox1.LabelVer.Text = "Version " & My.Application.Info.Version.ToString

            subConvertMapToArray()

            timeMoveCommandSent = Now

            subRecalculatePreDefinedDistances()

            ' The configure handler is called directly and is passed the Shown event's own sender
            ' and arguments.
            subConfigure_Click(sender, e)

            Call ftnBotStop(tbpBotPose)
            strStatusDriving = "Waiting for command "

            ' Speech recognition starts only after the bot has been stopped and the driving status
            ' reads as waiting.
            subStartSpeechRecognition()

            ' Pending window messages are handled here, before the ready phrase is sent and the
            ' first redraw runs.
            Application.DoEvents()

            ftnSendCommand("play phraseA 'Ready'")

            Call subRedraw(tbpBotPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subInitialize :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The redraw cannot re-enter itself. A call that arrives while boolRedrawInProgress is set
    ''' returns without drawing anything. The Catch clears the flag so that one failure does not
    ''' block every later redraw. The parameter hides the form's own tbpBotPose, so the pose that
    ''' gets drawn is the one passed in.
    ''' </summary>
    Public Sub subRedraw(ByVal tbpBotPose As typeBotPose)
        Try
            If Not boolRedrawInProgress Then
                boolRedrawInProgress = True

                ' Resizing, text and border updates happen only on the map control's thread. The
                ' Refresh and bot drawing further down run whichever thread this is.
                If Not myMap.InvokeRequired Then

                    If boolAllowRoboRealmToControlBot And Not boolAllowRRToControlBotIsActive Then AllowRRToControlBot()
                    If Me.WindowState <> FormWindowState.Minimized Then
                        ' The form is clamped to the primary screen's bounds on each redraw,
                        ' unless it is minimized.
                        If Me.Width > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Then
                            Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                        End If
                        If Me.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height Then
                            Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                        End If
                    End If

                    subLoadImage()
                    subUpdateAllText(tbpBotPose)

                    ' A 3D border marks each mode or toggle that is currently on: place bot, place
                    ' destination, stop and pause.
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

                    If boolStop Then
                        picStop.BorderStyle = BorderStyle.Fixed3D
                    Else
                        picStop.BorderStyle = BorderStyle.None
                    End If

                    If boolPause Then
                        picPause.BorderStyle = BorderStyle.Fixed3D
                    Else
                        picPause.BorderStyle = BorderStyle.None
                    End If

                    ' While the bot is still, the current visibility of the debug and landmark
                    ' windows is saved into the view flags. boolSettingsChanged is saved and put
                    ' back around these assignments, so any change they make to it is undone.
                    If Not boolBotIsMoving Then
                        boolViewDebug = frmDebug.Visible
                        boolSettingsChangedTemp = boolSettingsChanged
                        boolViewLM = frmLandMarkEdit.Visible
                        boolSettingsChanged = boolSettingsChangedTemp
                        If boolDock Then Call subDrawSmallPurpleCircle(tmcDock)
                    End If
                    ' While the bot drives to a destination, the map is not given keyboard focus.
                    If Not boolDrivingToDestination Then
                        myMap.Select()
                    End If
                End If
                ' The path and the bot are drawn after Refresh, so the form's repaint does not
                ' cover them.
                Me.Refresh()
                If boolDrivingToDestination Then Call subShowPath(tmcDestination)
                Call subDrawBot(tbpBotPose)
                boolRedrawInProgress = False
            End If
        Catch
            boolRedrawInProgress = False
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subRedraw")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing happens off the UI thread. There is no handler here, so a pose value outside a
    ''' spinner's range throws up to the caller; subRedraw catches and logs it.
    ''' </summary>
    Public Sub subUpdateAllText(ByVal tbpBotPose As typeBotPose)

        If Not Me.InvokeRequired Then
            updnOrientation.Value = tbpBotPose.Orientation

            subUpdateStatusLine()

            ' The pose window's six fields are filled only while that window is showing.
            If frmPose.Visible Then
                frmPose.updnLocationX.Value = tbpBotPose.Location.X
                frmPose.updnLocationY.Value = tbpBotPose.Location.Y
                frmPose.updnOrientation.Value = tbpBotPose.Orientation
                frmPose.updnUncertaintyX.Value = tbpBotPose.LocationUncertainty.X
                frmPose.updnUncertaintyY.Value = tbpBotPose.LocationUncertainty.Y
                frmPose.updnOrientationUncertainty.Value = tbpBotPose.OrientationUncertainty
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds one status line with fields starting at fixed columns 0, 40, 70, 85, 105 and 120.
    ''' Each field is padded with spaces and then cut back with Remove to the next column. Example:
    ''' "Waiting for command " has 20 characters; with 45 spaces it becomes 65, and Remove cuts it
    ''' to 40. Each padding is at least as long as the gap to the next column, so even an empty
    ''' field never gives Remove a negative count. A field longer than its gap is truncated.
    ''' </summary>
    Public Sub subUpdateStatusLine()

        Try
            If Not Me.InvokeRequired Then

                ' When the percentage equals 999, the laptop status text is left as it was.
                If sngLaptopBatteryPercent <> 999 Then strStatusLaptopVoltage = "Laptop: " & sngLaptopBatteryPercent.ToString & "%"

                ' Both connection flags are worked out again on every call. Other code that reads
                ' them sees the state as of the last status-line update.
                boolLocalRCCConnected = (boolEnableLocalRCC And classLRCCClient.Connected)

                boolRRConnected = (boolRoboRealmBotSelected Or boolEnableLocalRR) And classRoboRealmClient.Connected
                ' The comms text is rebuilt from scratch each time, with one tag for each link
                ' that is currently up.
                strStatusCommunications = "Comms: "
                If boolBotConnected Then strStatusCommunications = strStatusCommunications & "Bot "
                If boolCompassAttached Then strStatusCommunications = strStatusCommunications & "Compass "
                If boolRRConnected Then strStatusCommunications = strStatusCommunications & "RR "
                If boolLocalRCCConnected Then strStatusCommunications = strStatusCommunications & "LRCC "
                If classAPI1Server.Connected Then strStatusCommunications = strStatusCommunications & "API "
                If classAPI2Server.Connected Then strStatusCommunications = strStatusCommunications & "API2 "
                If boolEnableGotAGlyph And classGotAGlyphClient.Connected Then strStatusCommunications = strStatusCommunications & "Glyph "
                If boolKinectConnected Then strStatusCommunications = strStatusCommunications & "Kinect "

                Dim s2 As StringBuilder = New StringBuilder(strStatusDriving)
                Dim i As Short = s2.EnsureCapacity(191)
                s2.Append("                                             ")
                s2.Remove(40, s2.Length - 40)
                s2.Append(strStatusCommunications)
                s2.Append("                                   ")
                s2.Remove(70, s2.Length - 70)
                s2.Append(strStatusBotVoltage)
                s2.Append("                 ")
                s2.Remove(85, s2.Length - 85)
                s2.Append(strStatusLaptopVoltage)
                s2.Append("                         ")
                s2.Remove(105, s2.Length - 105)
                s2.Append(strStatusMouseCoordinates)
                s2.Append("                    ")
                s2.Remove(120, s2.Length - 120)
                s2.Append(strStatusMapContents)
                StatusDriving.Text = s2.ToString
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subUpdateStatusLine")
        End Try

    End Sub


    ''' <summary>
    ''' Redraws with the form's current bot pose. No Handles clause is attached here.
    ''' </summary>
    Private Sub subSizeChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        subRedraw(tbpBotPose)
    End Sub

    ''' <summary>
    ''' For constant acceleration, the time to reach speed is t = v/a and the distance covered is
    ''' ½·a·t². Example: v = 40, a = 20 gives t = 2 and ½·20·4 = 40 cm, which is then converted to
    ''' map units. The XY values repeat this with the speed capped at 30. The angular distance is
    ''' kept in the angular units and not converted. On Error Resume Next skips any failing
    ''' statement, and its target keeps its previous value.
    ''' </summary>
    Sub subBotSpeedCalculations()
        On Error Resume Next
        sngBotLinearAccelerationTime = sngBotLinearVelocity / sngBotLinearAcceleration
        sngBotLinearAccelerationDistance = ftnCmToMapUnits(sngBotLinearAcceleration * sngBotLinearAccelerationTime * sngBotLinearAccelerationTime * 0.5)

        sngBotLinearVelocityXY = Min(sngBotLinearVelocity, 30)
        sngBotLinearAccelerationTimeXY = sngBotLinearVelocityXY / sngBotLinearAcceleration
        sngBotLinearAccelerationDistanceXY = ftnCmToMapUnits(sngBotLinearAcceleration * sngBotLinearAccelerationTimeXY * sngBotLinearAccelerationTimeXY * 0.5)

        sngBotAngularAccelerationTime = sngBotAngularVelocity / sngBotAngularAcceleration
        sngBotAngularAccelerationDistance = sngBotAngularAcceleration * sngBotAngularAccelerationTime * sngBotAngularAccelerationTime * 0.5

    End Sub

    ''' <summary>
    ''' The map picture's size is the zoom times the image size. Example: a zoom of 0.5 on a
    ''' 1000×800 image gives a 500×400 control.
    ''' </summary>
    Public Sub subLoadImage()
        On Error Resume Next
        myMap.Image = imgMap
        myMap.Width = sngZoom * imgMap.Width
        myMap.Height = sngZoom * imgMap.Height
    End Sub

    Private Sub myMap_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles myMap.MouseWheel
        Try
            If Not Me.InvokeRequired Then
                If e.Delta <> 0 And Me.WindowState <> FormWindowState.Minimized Then
                    ' The form grows along its longer side by Delta/1000 of that side. With the
                    ' common wheel step of 120, an 800-pixel height becomes 800 + 96 = 896. The
                    ' map then gets the form's height minus 150, the zoom is taken from that, and
                    ' the width follows the image's aspect ratio plus an 80-pixel margin.
                    If Me.Height > Me.Width Then
                        Me.Height = Me.Height + CInt(Me.Height * e.Delta / 1000)
                        ' The 320 floor is applied only when the wheel shrinks the form.
                        If e.Delta <= 0 AndAlso Me.Height < 320 Then
                            Me.Height = 320
                        End If
                        If Me.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height Then
                            Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                        End If
                        myMap.Height = Me.Height - 150
                        sngZoom = myMap.Height / imgMap.Height
                        myMap.Width = sngZoom * imgMap.Width
                        Me.Width = myMap.Width + 80
                        If Me.Width > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Then
                            Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                        End If
                    Else
                        ' When the form is wider than tall, the same steps are applied to the
                        ' width, and the height follows from the zoom.
                        Me.Width = Me.Width + CInt(Me.Width * e.Delta / 1000)
                        If e.Delta <= 0 AndAlso Me.Width < 320 Then
                            Me.Width = 320
                        End If
                        If Me.Width > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Then
                            Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                        End If
                        myMap.Width = Me.Width - 80
                        sngZoom = myMap.Width / imgMap.Width
                        myMap.Height = sngZoom * imgMap.Height
                        Me.Height = myMap.Height + 150
                        If Me.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height Then
                            Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                        End If
                    End If
                    ' Pending resize messages are handled before the redraw uses the new sizes.
                    Application.DoEvents()
                    subRedraw(tbpBotPose)
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in myMap_MouseWheel")
        End Try
    End Sub

    ''' <summary>
    ''' This handler is wired to both MouseUp and MouseClick, so a single click runs it twice.
    ''' Destination placement clears its own flag on the first pass, so the second pass does not
    ''' start driving again. Bot placement has no such guard and simply sets the location again.
    ''' </summary>
    Public Sub myMap_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles myMap.MouseUp, myMap.MouseClick
        Try
            Dim tmcTempMapLocation, tmcNewLocation As typeMapCoordinate

            ' The position comes from the live cursor rather than from e, and it is then passed
            ' through ftnCheckMapArrayLimits.
            tmcTempMapLocation = ftnMouseToMapPosition()

            tmcTempMapLocation = ftnCheckMapArrayLimits(tmcTempMapLocation)

            boolMouseDown = (e.Button = MouseButtons.Left)
            ' A right-click opens the context menu at the screen cursor and cancels any drag.
            If e.Button = MouseButtons.Right Then
                boolMouseDown = False
                MapContextMenu.Visible = True
                MapContextMenu.Left = Control.MousePosition.X
                MapContextMenu.Top = Control.MousePosition.Y
                Exit Sub

            ElseIf boolPlaceBot And boolMouseDown Then
                frmDebug.subWriteLogs(Color.Black, " ")
                frmDebug.subWriteLogs(Color.Black, " ")
                frmDebug.subWriteLogs(Color.Black, " ******************************************************************************************")
                frmDebug.subWriteLogs(Color.Black, " ")
                frmDebug.subWriteLogs(Color.Black, " New Bot Location selected: Location = " & CInt(tmcTempMapLocation.X) & ", " & CInt(tmcTempMapLocation.Y))

                ' Place-bot mode stays on after a click. Only the pose's location changes, not its
                ' orientation.
                tbpBotPose.Location = tmcTempMapLocation
                subRedraw(tbpBotPose)


                Exit Sub

            ElseIf boolPlaceDestination And boolMouseDown Then
                ' Destination mode is one-shot. It also clears the stop flag so that driving can
                ' start.
                boolPlaceDestination = False
                boolStop = False

                frmDebug.subWriteLogs(Color.Black, " ")
                frmDebug.subWriteLogs(Color.Black, " ")
                frmDebug.subWriteLogs(Color.Black, " ******************************************************************************************")
                frmDebug.subWriteLogs(Color.Black, " ")
                frmDebug.subWriteLogs(Color.Black, " TORRERIO       (" & My.Application.Info.Version.ToString(3) & ")")
                frmDebug.subWriteLogs(Color.Black, " New destination selected: Location = " & CInt(tmcTempMapLocation.X) & ", " & CInt(tmcTempMapLocation.Y))


                tmcDestination = tmcTempMapLocation
                subRedraw(tbpBotPose)

                ' The destination marker is drawn after the redraw, so that the redraw's refresh
                ' does not paint over it.
                subDrawDestination(tmcDestination)

                ' A destination inside a wall gets a spoken refusal and starts no drive. Otherwise
                ' docking is cancelled before driving begins.
                If ftnInWall(tmcTempMapLocation) = True Then
                    ftnSendCommand("play phrase ' I'm sorry Dave. I'm afraid I can't do that '")
                Else
                    ftnSendCommand("play phraseA OK")
                    boolDock = False
                    subDriveToDestination_Top(tmcDestination)
                End If
            ElseIf frmLandMarkEdit.Visible And frmLandMarkEdit.boolLocationFocused And boolMouseDown Then
                ' This uses the cursor position again, without the limit check applied above. A
                ' value past a spinner's Maximum throws, and the exception is logged below.
                tmcNewLocation = ftnMouseToMapPosition()
                frmLandMarkEdit.UpDnLocX.Value = tmcNewLocation.X
                frmLandMarkEdit.UpDnLocX.Text = (tmcNewLocation.X)
                frmLandMarkEdit.UpDnLocY.Value = tmcNewLocation.Y
                frmLandMarkEdit.UpDnLocY.Text = (tmcNewLocation.Y)
                subRedraw(tbpBotPose)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in myMap_Click")
        End Try

    End Sub

    Public Sub myMap_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles myMap.MouseMove
        Try

            Dim tmcNewLocation As typeMapCoordinate

            ' The map arrays are indexed with this position without any limit check. A position
            ' outside the arrays throws, the exception is logged, and the status text is not
            ' updated.
            tmcNewLocation = ftnMouseToMapPosition()

            myMap.Select()
            ' The coordinates are shown zero-padded to four digits. The map contents show the raw
            ' SLAM value and the path value in SLAM mode; otherwise they show the navigation map,
            ' path and wall-distance values.
            strStatusMouseCoordinates = tmcNewLocation.X.ToString("0000") & ", " & tmcNewLocation.Y.ToString("0000")
            If boolSlam Then
                strStatusMapContents = byteSlamRawMapArray(tmcNewLocation.X, tmcNewLocation.Y).ToString() & ", " & intPathArray(tmcNewLocation.X, tmcNewLocation.Y)
            Else
                strStatusMapContents = byteNavigationMap(tmcNewLocation.X, tmcNewLocation.Y).ToString() & ", " & intPathArray(tmcNewLocation.X, tmcNewLocation.Y) & ", " & byteDistanceFromWallArray(tmcNewLocation.X, tmcNewLocation.Y).ToString()
            End If
            ' Releasing the left button ends a drag, even if the release happened off the map.
            If e.Button <> MouseButtons.Left Then boolMouseDown = False

            If boolPlaceBot And boolMouseDown Then
                tbpBotPose.Location = ftnMouseToMapPosition()
                ' Dragging the bot marks the settings as changed; a plain click does not.
                boolSettingsChanged = True
                subRedraw(tbpBotPose)
                Exit Sub
            ElseIf boolPlaceDestination And boolMouseDown Then
                tmcDestination = tmcNewLocation
                subRedraw(tbpBotPose)
                subDrawDestination(tmcDestination)
                Exit Sub
            ElseIf frmLandMarkEdit.Visible And boolMouseDown And frmLandMarkEdit.boolValidtyRegionFocused Then
                ' The validity region is drawn from the anchor point that myMap_Down stored when
                ' the button went down.
                Call subLMValidityRegion(tmcMouseDown)
                Exit Sub
            ElseIf frmLandMarkEdit.Visible And boolMouseDown And frmLandMarkEdit.boolLocationFocused Then
                frmLandMarkEdit.UpDnLocX.Value = tmcNewLocation.X
                frmLandMarkEdit.UpDnLocX.Text = (tmcNewLocation.X)
                frmLandMarkEdit.UpDnLocY.Value = tmcNewLocation.Y
                frmLandMarkEdit.UpDnLocY.Text = (tmcNewLocation.Y)
                subRedraw(tbpBotPose)
                Exit Sub
            End If
            ' The text is updated only when no drag branch above exited early.
            Call subUpdateAllText(tbpBotPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in myMap_MouseMove")
        End Try

    End Sub

    ''' <summary>
    ''' A left press arms boolMouseDown for drags in myMap_MouseMove. These landmark branches apply
    ''' only when neither bot nor destination placement is active.
    ''' </summary>
    Public Sub myMap_Down(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles myMap.MouseDown
        Try
            Dim tmcNewLocation As typeMapCoordinate

            boolMouseDown = (e.Button = MouseButtons.Left)

            If e.Button = MouseButtons.Right Then
                boolMouseDown = False
                MapContextMenu.Visible = True
                MapContextMenu.Left = Control.MousePosition.X
                MapContextMenu.Top = Control.MousePosition.Y
                Exit Sub
            ElseIf Not boolPlaceDestination And Not boolPlaceBot And boolMouseDown And frmLandMarkEdit.Visible And frmLandMarkEdit.boolValidtyRegionFocused Then
                ' Stores the anchor corner for the landmark validity region, which the move
                ' handler then drags from.
                tmcMouseDown = ftnMouseToMapPosition()
                Exit Sub
            ElseIf Not boolPlaceDestination And Not boolPlaceBot And boolMouseDown And frmLandMarkEdit.Visible And frmLandMarkEdit.boolLocationFocused And boolMouseDown Then
                tmcNewLocation = ftnMouseToMapPosition()
                frmLandMarkEdit.UpDnLocX.Value = tmcNewLocation.X
                frmLandMarkEdit.UpDnLocX.Text = (tmcNewLocation.X)
                frmLandMarkEdit.UpDnLocY.Value = tmcNewLocation.Y
                frmLandMarkEdit.UpDnLocY.Text = (tmcNewLocation.Y)
                subRedraw(tbpBotPose)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in myMap_Down")
        End Try

    End Sub

    ''' <summary>
    ''' Despite its name, this runs whenever the form is activated. It waits before redrawing the
    ''' bot, and any error is skipped.
    ''' </summary>
    Public Sub myMap_DragOver(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        On Error Resume Next
        subWait(100)
        subDrawBot(tbpBotPose)
    End Sub

    ''' <summary>
    ''' Redraws the bot on every DragOver event raised over the form.
    ''' </summary>
    Public Sub me_DragOver(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DragOver
        subDrawBot(tbpBotPose)
    End Sub

    ''' <summary>
    ''' This also handles Shown, along with subInitialize. It waits and then draws the bot, and any
    ''' error is skipped.
    ''' </summary>
    Public Sub me_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        On Error Resume Next
        subWait(100)
        subDrawBot(tbpBotPose)
    End Sub


End Class
End Namespace
