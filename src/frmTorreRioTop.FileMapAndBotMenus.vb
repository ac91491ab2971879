' Menu handlers of the main robot form that load and save settings and maps, pick and tune the
' robot base, and run the shutdown. The settings handlers call LoadSettings or SaveSettings and
' keep unsaved edits in boolSettingsChanged, which the shutdown reads to decide whether to prompt
' for a save. The map handlers all end in subOpenMap, which replaces bmpMap, resizes the per-cell
' arrays and reseeds the particles. The base-selection and tuning handlers write shared drive and
' scan variables, call subRecalculateVariables, then rebuild the menu with subConfigureMenu and
' reopen its drop-downs. Exit from the menu or from the window goes to subTorreRioExit, which
' stops the robot and devices, disables the timers and ends the application.
Namespace TorreRio
Partial Public Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reloads the settings from TorreRio_Settings.xml in the working directory and applies them. A
    ''' call from another thread is sent back to the UI thread with Invoke, which waits for it to
    ''' finish. Any exception is logged rather than raised.
    ''' </summary>
    Public Sub mnuLoadSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLoadSettings.Click
        Try

            If Me.InvokeRequired Then
                ' The delegate points back at this same handler, so the invoked pass runs the Else
                ' branch on the UI thread.
                Dim d As New DelegateLoadSettings(AddressOf mnuLoadSettings_Click)
                Me.Invoke(d, New Object() {sender, e})
            Else
                StatusDriving.ForeColor = Color.Black
                LoadSettings("TorreRio_Settings.xml")
                ' Cleared before subInitialize, so the just-loaded values count as saved and exit
                ' will not prompt unless something changes afterwards.
                boolSettingsChanged = False
                subInitialize()
                Refresh()
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuLoadSettings_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Works like the fixed-file load but with a picked file. Cancel skips only LoadSettings: the
    ''' changed flag is still cleared and subInitialize still runs on the current values, so Cancel
    ''' also drops any pending save prompt on exit.
    ''' </summary>
    Private Sub mnuLoadSettingsFileSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLoadSettingsFileSelect.Click
        On Error Resume Next

        StatusDriving.ForeColor = Color.Black
        OpenFD.Title = "Load TorreRio Settings"
        OpenFD.Filter = "xml Files(*.xml)|*.xml"
        If OpenFD.ShowDialog() <> DialogResult.Cancel Then
            LoadSettings(OpenFD.FileName)
        End If
        boolSettingsChanged = False
        subInitialize()
        Refresh()
    End Sub

    Public Sub mnuSaveSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveSettings.Click
        On Error Resume Next

        ' A failed save keeps the settings marked as changed, so the exit still offers to save them.
        If SaveSettings("TorreRio_Settings.xml") Then boolSettingsChanged = False
    End Sub
    ''' <summary>
    ''' Takes no parameters so subTorreRioExit can call it directly as the save-on-exit prompt.
    ''' Cancel still clears boolSettingsChanged.
    ''' </summary>
    Private Sub mnuSaveSettingsFileSelect_Click() Handles mnuSaveSettingsFileSelect.Click
        On Error Resume Next

        ' A new dialog is made on each call, so its folder and file name are not shared with the
        ' OpenFD dialog used for loading.
        Dim SFD As New SaveFileDialog

        SFD.Title = "TorreRio Settings Changed - Save?"
        SFD.Filter = "xml Files(*.xml)|*.xml"
        If SFD.ShowDialog() <> DialogResult.Cancel Then
            SaveSettings(SFD.FileName)
        End If
        boolSettingsChanged = False
    End Sub
    ''' <summary>
    ''' Dir returns an empty string when the file is missing, so a delete is tried only for an
    ''' existing log. AllDialogs lets Windows show its confirmation and progress UI, DoNothing makes
    ''' a user Cancel return quietly instead of throwing, and DeletePermanently skips the recycle
    ''' bin.
    ''' </summary>
    Private Sub mnuNewLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewLog.Click
        If Dir("TorreRio_Log.txt") <> "" Then
            My.Computer.FileSystem.DeleteFile("TorreRio_Log.txt", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently, Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)
        End If
    End Sub
    ''' <summary>
    ''' Opens the log in Notepad by a path relative to the current working directory. The call does
    ''' not wait for Notepad to close, and the returned Process is not used.
    ''' </summary>
    Private Sub mnuOpenMapLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenMapLog.Click
        Dim process As System.Diagnostics.Process
        process = Diagnostics.Process.Start("notepad", "TorreRio_Log.txt")
    End Sub
    ''' <summary>
    ''' This one handler serves the Exit menu, FormClosing and FormClosed, and Me.Close inside
    ''' subTorreRioExit raises the form events again. boolAlreadyClosed makes the shutdown steps run
    ''' only once.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExit.Click, Me.FormClosed, Me.FormClosing
        subTorreRioExit()
    End Sub
    Private Sub subTorreRioExit()
        Try

            If boolAlreadyClosed = False Then
                boolAlreadyClosed = True

                frmDebug.subWriteLogs("subTorreRioExit:START")

                ' The first stop uses the configured stopped power and runs only while a bot link
                ' is up. The next stop uses power 0 whether or not the bot is connected, and the
                ' pose it returns is discarded.
                If boolBotConnected = True Then
                    tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                End If

                boolStop = False

                subSpeak("play phrase 'Goodby'")
                ftnBotStop(tbpBotPose, 0)

                ' Devices are shut down in this order: arm, video, the er1 control program, then
                ' the save prompt, the laser and its port.
                frmArm.boolArmClose = True
                frmVideo.subVideoExit()

                subCloseRcc()

                ' The save prompt appears only when there are unsaved changes and the exit was not
                ' requested as an API shutdown or quit.
                If boolSettingsChanged = True And boolApiShutDown = False And boolApiQuit = False Then
                    mnuSaveSettingsFileSelect_Click()
                End If
                subUrgLaserOff()

                ftnUrgClose()

                frmDebug.subWriteLogs("subTorreRioExit: boolShutDown")
                ' The frame grabber is detached from the GUI timer before the timers stop, so the
                ' tick no longer pulls video frames.
                RemoveHandler timerGUI.Tick, AddressOf frmVideo.FrameGrabber

                frmPose.timerPoseUpdate.Enabled = False
                frmLandMarkEdit.timerLmUpdate.Enabled = False
                timerWatchDog.Enabled = False
                timerGUI.Enabled = False
                frmDebug.timerDebug.Enabled = False

                ' Feature and connection flags are cleared before the ER1 link and the Kinect are
                ' closed.
                boolKinectConnected = False
                boolEnableRcc = False
                boolEnableVideo = False
                boolER1Selected = False
                boolEnableFaceRecognition = False

                ftnER1_Close()
                boolBotConnected = False
                ftnKinectStop()

                subWait_ms(500)
                boolShutDown = True
                ' subWait ends at once when boolShutDown is set: a sleep gives the loops their second
                ' to see the flag and end, before the runtime ends them mid-wait.
                Threading.Thread.Sleep(1000)

                ' For an API shutdown request the machine is powered off: shutdown -s requests a
                ' power-off and -t 00 sets no delay.
                If boolApiShutDown = True Then
                    Dim process As System.Diagnostics.Process
                    process = Diagnostics.Process.Start("shutdown", "-s -t 00")
                End If
                ' Logged before the exit: writing the log pumps messages (DoEvents), which under Mono
                ' takes up the quit that Application.Exit posts, and the program would not end.
                frmDebug.subWriteLogs("subTorreRioExit: End")
                Application.Exit()
                Me.Close()
            End If
        Catch exError As Exception
            ' If any step throws, the remaining shutdown steps are skipped. Application.Exit and
            ' End then end the process, and devices not yet closed are left as they are.
            frmDebug.subWriteLogs(" EXCEPTION in subTorreRioExit :  " & exError.ToString)
            Application.Exit()
            End
        End Try
    End Sub
    ''' <summary>
    ''' Ends each running process named er1, which is the process name without its .exe extension.
    ''' CloseMainWindow only posts a close request and Kill follows at once, so each process is
    ''' ended by force either way. An exception, for example from a process that exits between the
    ''' two calls, ends the loop and is logged, and any later processes stay running.
    ''' </summary>
    Public Sub subCloseRcc()
        'tries to close an existing er1 rcc process

        Dim processes() As System.Diagnostics.Process
        Try
            frmDebug.subWriteLogs(" subCloseRcc Start")
            processes = Diagnostics.Process.GetProcessesByName("er1")
            If processes.Length <> 0 Then
                For process As Integer = 0 To processes.Count - 1
                    processes(process).CloseMainWindow()
                    processes(process).Kill()
                Next
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subCloseRcc :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a chosen bitmap in Paint and loads the edited file as the current map after Paint
    ''' exits. subResizeMap and the refresh run on Cancel too, so the map area is redrawn for the
    ''' unchanged map.
    ''' </summary>
    Private Sub mnuEditMap_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditMap.Click
        Try
            OpenFD.Title = "Edit a Map"
            OpenFD.Filter = "BitMap Files(*.bmp)|*.bmp"

            If OpenFD.ShowDialog <> DialogResult.Cancel Then
                ' WaitForExit blocks the UI thread until Paint closes. The edited file is then
                ' reloaded through subOpenMap, which disposes the old map; the GUI ticks of the
                ' wait below still draw it.
                Diagnostics.Process.Start("mspaint", """" & OpenFD.FileName & """").WaitForExit()
                subWait_ms(500)

                subOpenMap(OpenFD.FileName)
            End If
            subResizeMap()
            Me.Refresh()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuEditMap_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Lets the user pick a bitmap and hands it to subOpenMap. Cancel leaves the current map as it
    ''' is.
    ''' </summary>
    Public Sub mnuOpenMap_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenMap.Click
        Try
            OpenFD.Title = "Open a New Map"
            OpenFD.Filter = "BitMap Files(*.bmp)|*.bmp"

            If OpenFD.ShowDialog <> DialogResult.Cancel Then
                subOpenMap(OpenFD.FileName)
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuOpenMap_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the bmpMap held in memory to a chosen path; this is not a copy of the file the map
    ''' came from. Errors such as an unwritable path are logged.
    ''' </summary>
    Private Sub mnuSaveMap_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveMap.Click
        Try
            Dim SFD As New SaveFileDialog
            SFD.Title = "Save a copy of the map"

            SFD.Filter = "BitMap Files(*.bmp)|*.bmp"
            If SFD.ShowDialog <> DialogResult.Cancel Then
                bmpMap.Save(SFD.FileName)
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuSaveMap_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the current map with the bitmap in strFileName and rebuilds everything sized by it.
    ''' From another thread the call is queued with BeginInvoke and returns before the map is
    ''' loaded, so the new map may not be in place yet when it returns.
    ''' </summary>
    Public Sub subOpenMap(ByRef strFileName As String)
        Try
            If Me.InvokeRequired Then
                Dim d As New DelegateOpenMap(AddressOf subOpenMap)
                Me.BeginInvoke(d, New Object() {strFileName})
            Else
                ' Image.FromFile keeps the file locked while the image is open. Copying it into a
                ' new Bitmap and disposing the source in the Using block frees the file, so Paint
                ' can edit it and a save can overwrite it. A missing or unreadable file throws
                ' here, before bmpMap is disposed, so the old map stays in place.
                Using imgFile As Image = Image.FromFile(strFileName)
                    bmpMap.Dispose()
                    bmpMap = New Bitmap(imgFile)
                End Using
                intMapHeight = bmpMap.Height
                intMapWidth = bmpMap.Width
                ' ReDim takes inclusive upper bounds, so each dimension gets one extra slot. For
                ' example, a 200 by 100 map with intParticles at 50 gives an array of 51 x 201 x
                ' 101 elements. ReDim also clears the contents, which the conversion calls below
                ' fill again.
                ReDim boolOccupiedCell(intParticles, intMapWidth, intMapHeight)
                ReDim intDistanceFromWallSquaredArray(intParticles, intMapWidth, intMapHeight)
                ReDim intPathArray(intMapWidth, intMapHeight)
                subResizeMap()

                ' The PictureBox gets its own clone, so later drawing on bmpMap does not change
                ' the shown image. The previous clone is disposed to free its memory.
                If myMap.Image IsNot Nothing Then
                    myMap.Image.Dispose()
                End If
                myMap.Image = DirectCast(bmpMap.Clone(), Image)

                ' Runs after the arrays are sized. Map-derived variables are recalculated, the map
                ' is converted into the arrays for intBestParticle and into the shared array, and
                ' only then are the particles seeded around tbpBotPose. strMapFileName changes
                ' only after all of these steps succeed.
                subRecalculateVariables()
                subConvertMapToArrays(intBestParticle)
                subConvertMapToArray()
                subInitParticles(tbpBotPose)
                strMapFileName = strFileName
                Refresh()
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subOpenMap :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Toggles the landmark editor window and copies its visibility into boolViewLM. Focus goes to
    ''' the editor even when it has just been hidden.
    ''' </summary>
    Private Sub mnuViewLM_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next

        frmLandMarkEdit.Visible = Not frmLandMarkEdit.Visible
        boolViewLM = frmLandMarkEdit.Visible
        frmLandMarkEdit.Focus()
    End Sub
    ''' <summary>
    ''' Shows the scanner configuration window and gives it focus. This handler only makes the
    ''' window visible; it never hides it.
    ''' </summary>
    Private Sub subScannerConfigure(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuScannerConfigure.Click
        On Error Resume Next

        classScanner.Visible = True
        classScanner.Focus()
    End Sub
    ''' <summary>
    ''' Shows the distance compensation window. On Error Resume Next swallows any failure to show
    ''' it.
    ''' </summary>
    Private Sub mnuDistanceCompensation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDistanceCompensation.Click
        On Error Resume Next

        frmDistanceComp.Visible = True
        frmDistanceComp.Focus()
    End Sub
    ''' <summary>
    ''' Toggles the ER1 choice. Checking it runs subER1Configure, which unchecks the other bases;
    ''' unchecking it only clears boolER1Selected and leaves no base selected. The menu is then
    ''' rebuilt, and the Configure, Bot Configure and Bot Select drop-downs are reopened in that
    ''' order so the user stays at the same place in the menu.
    ''' </summary>
    Private Sub mnuER1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuER1.Click
        Try
            mnuER1.Checked = Not mnuER1.Checked
            boolER1Selected = mnuER1.Checked
            If boolER1Selected = True Then
                subER1Configure()
            End If
            boolSettingsChanged = True
            subConfigureMenu()
            mnuConfigure.ShowDropDown()
            mnuBotConfigure.ShowDropDown()
            mnuBotSelect.ShowDropDown()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuER1_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Selects the ER1 base. It sets the three menu checks and selection flags so only ER1 is on
    ''' and loads the ER1 beam count, accuracy and travel limit. It then recomputes the beam angles
    ''' and calibration before subRecalculateVariables. boolBotConnected takes the result of the
    ''' last ftnER1_ComsConfig call.
    ''' </summary>
    Public Sub subER1Configure()
        Try
            mnuER1.Checked = True
            mnuGBot.Checked = False
            mnuHero.Checked = False

            boolGBotSelected = False
            boolHeroSelected = False
            boolER1Selected = True

            intNumberOfBeams = 64
            sngBotMovementAccuracy = 0.7
            sngMaxTravel_i = 111

            subCalculateScanBeamAngles()
            subCalculateScanCalCoefficients()
            subRecalculateVariables()

            ftnER1_ComsConfig()

            strStatusDriving = "ER1 Configured "

            boolBotConnected = ftnER1_ComsConfig()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subER1Configure :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same toggle pattern as ER1, with subHeroConfigure making the exclusive selection.
    ''' Errors are ignored by On Error Resume Next rather than logged.
    ''' </summary>
    Private Sub mnuHero_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHero.Click
        On Error Resume Next

        mnuHero.Checked = Not mnuHero.Checked
        boolHeroSelected = mnuHero.Checked
        If boolHeroSelected = True Then
            subHeroConfigure()
        End If
        boolSettingsChanged = True
        subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuBotConfigure.ShowDropDown()
        mnuBotSelect.ShowDropDown()
    End Sub
    ''' <summary>
    ''' Selects or clears the GBot base. The exclusive selection and the values (64 beams, accuracy
    ''' 0.7, max travel 111) are set inline here. The result of ftnGBot_Config is not stored, so
    ''' boolBotConnected keeps its previous value.
    ''' </summary>
    Private Sub mnuGBot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGBot.Click
        Try
            mnuGBot.Checked = Not mnuGBot.Checked
            boolGBotSelected = mnuGBot.Checked
            If boolGBotSelected = True Then
                mnuHero.Checked = False
                boolHeroSelected = False
                mnuER1.Checked = False
                boolER1Selected = False

                intNumberOfBeams = 64
                sngBotMovementAccuracy = 0.7

                sngMaxTravel_i = 111

                subCalculateScanBeamAngles()
                subCalculateScanCalCoefficients()
                subRecalculateVariables()

                ftnGBot_Config()
            End If
            boolSettingsChanged = True
            subConfigureMenu()
            mnuConfigure.ShowDropDown()
            mnuBotConfigure.ShowDropDown()
            mnuBotSelect.ShowDropDown()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuGBot_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Selects the Hero base and loads its drive limits, diameter and travel limit before the link
    ''' is opened.
    ''' </summary>
    Public Sub subHeroConfigure()
        Try
            mnuER1.Checked = False
            mnuGBot.Checked = False
            mnuHero.Checked = True
            boolGBotSelected = False
            boolHeroSelected = True
            boolER1Selected = False

            sngBotAngularAcceleration = 999
            sngBotAngularVelocity = 999
            sngBotLinearVelocityPlanned = 40
            sngBotLinearAcceleration = 40
            sngBotDiameter = 14.5
            sngBotMovementAccuracy = 0.4

            sngMaxTravel_i = 48
            ' Hero scan values (350 degree field, 40 beams, range 0 to 100 inches) are set only
            ' when neither the URG laser nor the Kinect is connected, so a connected scanner keeps
            ' its own beam layout.
            If boolURGConnected = False And boolKinectConnected = False Then
                sngScanFOV = 350
                tmcScanVectorOffset.X = 0 'rcc posital offset of hokuyo urg relative to bot pose
                tmcScanVectorOffset.Y = 0
                intScanOffsetDegrees = 0
                intScanVectorsMaxRangeInches = 100
                intScanVectorsMinRangeInches = 0
                intNumberOfBeams = 40
                subCalculateScanBeamAngles()
                subCalculateScanCalCoefficients()
            End If

            subRecalculateVariables()

            boolStop = True   'stop for stasis until python is up.

            strStatusDriving = "Hero Configured "

            ' The status text is set before the link result is known. boolBotConnected is whatever
            ' ftnHeroComsConfig returns.
            boolBotConnected = ftnHeroComsConfig()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subHeroConfigure :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the Hero S19 download, then repaints the form.
    ''' </summary>
    Private Sub mnuDownloadHeroS19_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        subHeroS19Download()

        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Toggles bumper switch use for the ER1 and marks the settings as changed. The menu is rebuilt
    ''' and the Configure and Options drop-downs are reopened.
    ''' </summary>
    Private Sub mnuEnableBumperSwitches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEnableBumperSwitches.Click
        On Error Resume Next

        mnuEnableBumperSwitches.Checked = Not mnuEnableBumperSwitches.Checked
        boolEnableBumperSwitches_ER1 = mnuEnableBumperSwitches.Checked

        boolSettingsChanged = True
        subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuOptions.ShowDropDown()
    End Sub
    Private Sub mnuBotComPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBotComPort.Click
        Try
            ' Only a Hero base uses this port; with any other selection the click does nothing.
            If boolHeroSelected = True Then
                ' ftnHeroComsConfig opens the port that strBotComName names. InputBox returns an
                ' empty string on Cancel, which leaves the port as it was.
                Dim strPortName As String = InputBox("Enter Bot Com Port (ie COM1 or COM2 or ... )", "Bot Com Port Name", strBotComName)
                If strPortName = "" Then Exit Sub
                strBotComName = strPortName
                boolSettingsChanged = True
                subConfigureMenu()

                mnuConfigure.ShowDropDown()
                mnuBotConfigure.ShowDropDown()
                ' The flag is cleared first so it reads False while the port is reconfigured, then
                ' it takes the new connection result.
                boolBotConnected = False
                boolBotConnected = ftnHeroComsConfig()
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuBotComPort_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Str gives the current diameter with a leading space for positive values, for example "
    ''' 14.5", and IsNumeric accepts that if the user keeps the default. Cancel or a non-numeric
    ''' entry keeps the old diameter. The recalculation, the map array rebuild and the changed flag
    ''' still run in every case.
    ''' </summary>
    Private Sub mnuBotDiameter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBotDiameter.Click
        On Error Resume Next

        Dim strTempInput As String
        strTempInput = InputBox("Enter Bot Diameter (in inches) ", "Bot Diameter ", Str(sngBotDiameter))

        If strTempInput <> "" And IsNumeric(strTempInput) = True Then
            sngBotDiameter = Convert.ToSingle(strTempInput)
        End If
        subRecalculateVariables()
        subConvertMapToArrays(intBestParticle)
        boolSettingsChanged = True
        subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuBotConfigure.ShowDropDown()
    End Sub
    ''' <summary>
    ''' Entries outside 0 to 100, such as 150 or -5, are replaced by 60 and a beep is played. An
    ''' empty or non-numeric entry leaves the power unchanged.
    ''' </summary>
    Private Sub mnuPowerMoving_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPowerMoving.Click
        Try
            Dim strTempInput As String
            strTempInput = InputBox("Enter Power Moving (0-100) ", "Power Moving", Str(intPowerMoving))
            If strTempInput <> "" And IsNumeric(strTempInput) = True Then
                intPowerMoving = Convert.ToSingle(strTempInput)
                If intPowerMoving > 100 Or intPowerMoving < 0 Then
                    intPowerMoving = 60
                    subSpeak("play phrase Beep")
                End If
            End If

            subConfigureMenu()
            mnuConfigure.ShowDropDown()
            mnuBotConfigure.ShowDropDown()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuPowerMoving_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Entries outside 0 to 100 fall back to 6 with a beep. Any accepted or replaced value is
    ''' applied at once by stopping the bot at that power.
    ''' </summary>
    Private Sub mnuPowerStopped_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPowerStopped.Click
        Try
            Dim strTempInput As String

            strTempInput = InputBox("Enter Power Stopped (0-100) ", "Power Stopped", Str(intPowerStopped))
            If strTempInput <> "" And IsNumeric(strTempInput) = True Then
                intPowerStopped = Convert.ToSingle(strTempInput)
                If intPowerStopped > 100 Or intPowerStopped < 0 Then
                    intPowerStopped = 6
                    subSpeak("play phrase Beep")
                End If
                ftnBotStop(tbpBotPose, intPowerStopped)
            End If
            subConfigureMenu()
            mnuConfigure.ShowDropDown()
            mnuBotConfigure.ShowDropDown()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuPowerStopped_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The wheel separation is entered in centimetres. Only a numeric entry changes it, and a valid
    ''' entry also sends a stop at the stopped power.
    ''' </summary>
    Private Sub mnuWheelSeparation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWheelSeparation.Click
        Try
            Dim strTempInput As String
            strTempInput = InputBox("Enter WheelSeparation in cm ", "Wheel Separation", Str(sngBotWheelSeparation))
            If strTempInput <> "" And IsNumeric(strTempInput) = True Then
                sngBotWheelSeparation = Convert.ToSingle(strTempInput)
                ftnBotStop(tbpBotPose, intPowerStopped)
            End If
            subConfigureMenu()
            mnuConfigure.ShowDropDown()
            mnuBotConfigure.ShowDropDown()
        Catch exError As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuWheelSeparation_Click :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' An acceleration of zero or below is clamped to 1; for example, an entry of -5 becomes 1
    ''' cm/s². Cancel still recalculates and marks the settings as changed.
    ''' </summary>
    Private Sub mnuAcceleration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBotAcceleration.Click
        On Error Resume Next

        Dim strTempInput As String
        strTempInput = InputBox("Enter the Bot Acceleration in centimeters per second /second ", "Acceleration", Str(sngBotLinearAcceleration))
        If strTempInput <> "" And IsNumeric(strTempInput) = True Then
            sngBotLinearAcceleration = Convert.ToSingle(strTempInput)
            If sngBotLinearAcceleration <= 0 Then
                sngBotLinearAcceleration = 1
            End If
        End If
        subRecalculateVariables()
        boolSettingsChanged = True
        subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuBotConfigure.ShowDropDown()
    End Sub
    ''' <summary>
    ''' The planned velocity also becomes the maximum velocity. The command sends Int of the value,
    ''' which rounds down, so 40.7 is sent as 40. The command is sent on Cancel too, repeating the
    ''' current value.
    ''' </summary>
    Private Sub mnuVelocity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuVelocity.Click
        On Error Resume Next

        Dim strTempInput As String

        strTempInput = InputBox("Enter the Bot Linear Velocity in centimeters per second  ", "Velocity", Str(sngBotLinearVelocityPlanned))

        If strTempInput <> "" And IsNumeric(strTempInput) = True Then
            sngBotLinearVelocityPlanned = Convert.ToSingle(strTempInput)
            sngBotLinearVelocityMax = sngBotLinearVelocityPlanned
        End If
        subRecalculateVariables()
        boolSettingsChanged = True

        ftnSendCommand("set linear velocity " & Int(sngBotLinearVelocityPlanned).ToString)
        subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuBotConfigure.ShowDropDown()
    End Sub
    ''' <summary>
    ''' Works like the linear velocity handler: the command carries the whole-degree part, so 45.9
    ''' is sent as 45, and it is sent on Cancel as well.
    ''' </summary>
    Private Sub mnuAngularVelocity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAngularVelocity.Click
        On Error Resume Next

        Dim strTempInput As String
        strTempInput = InputBox("Enter the Bot Angular Velocity in degrees per second  ", "AngularVelocity", Str(sngBotAngularVelocity))
        If strTempInput <> "" And IsNumeric(strTempInput) = True Then
            sngBotAngularVelocity = Convert.ToSingle(strTempInput)
        End If
        subRecalculateVariables()
        boolSettingsChanged = True
        ftnSendCommand("set angular velocity  " & Int(sngBotAngularVelocity).ToString)

        subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuBotConfigure.ShowDropDown()
    End Sub
End Class
End Namespace
