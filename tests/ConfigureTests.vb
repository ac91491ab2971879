''' <summary>
''' The main window's Configure menu: bot choice, the parameter input boxes, the options, and the
''' Pose, Landmarks, Distance compensation, Scanner and Dock windows.
''' </summary>
<Collection("App")>
Public Class ConfigureTests
    Friend Shared ReadOnly Property frmTop As frmTorreRioTop
        Get
            Return CType(AppFixture.frmMain, frmTorreRioTop)
        End Get
    End Property

    ''' <summary>
    ''' Runs subClickIt (a click) on the UI thread without waiting for it, answers each input box
    ''' it opens with the next of strAnswers (an empty answer is what Cancel returns), presses OK
    ''' on each message box, and returns once the click has run to its end.
    ''' </summary>
    Friend Shared Sub subClick(ByVal subClickIt As Action, ByVal ParamArray strAnswers() As String)
        ' BeginInvoke queues the click on the UI thread and returns at once. A blocking Invoke
        ' would not return while a modal input box is open, so the loop below could never answer
        ' it.
        Dim iarClick As IAsyncResult = AppFixture.frmMain.BeginInvoke(subClickIt)
        ' This indexes strAnswers and advances only when a dialog with a text box is filled. If a
        ' box opens after the answers run out, strAnswers(intAnswer) throws.
        Dim intAnswer As Integer = 0
        ' The loop checks this limit on each pass, so a click stuck behind an unexpected window
        ' fails after 60 seconds instead of hanging.
        Dim timeLimit As Date = Now.AddSeconds(60)
        Do Until iarClick.IsCompleted
            Assert.True(Now < timeLimit, "The click did not end")
            ' The form list is read on the UI thread. Requiring DialogResult None skips a dialog
            ' whose button has already set its result and is closing, so it is not answered a
            ' second time.
            Dim frmDialog As Form = AppFixture.ftnOnUi(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(frm) frm.Modal AndAlso frm.Visible AndAlso frm.DialogResult = DialogResult.None))
            If frmDialog IsNot Nothing Then
                ' Invoke runs on the UI thread, which is pumping the dialog's modal loop, so this
                ' returns while the click itself is still pending.
                frmDialog.Invoke(Sub()
                                     ' Only the first text box on the dialog is filled. A dialog
                                     ' without one uses no answer; only its button is pressed.
                                     Dim txtAnswer As TextBox = frmDialog.Controls.OfType(Of TextBox).FirstOrDefault
                                     If txtAnswer IsNot Nothing Then
                                         txtAnswer.Text = strAnswers(intAnswer)
                                         intAnswer += 1
                                     End If
                                     ' This presses the dialog's AcceptButton, or the first Button
                                     ' among its direct controls when no AcceptButton is set.
                                     ' First throws if the dialog has no button.
                                     CType(If(frmDialog.AcceptButton, frmDialog.Controls.OfType(Of Button).First), Button).PerformClick()
                                 End Sub)
            End If
            ' The loop polls every 100 ms and answers at most one dialog per pass, so boxes that a
            ' click opens one after another are answered in turn.
            Threading.Thread.Sleep(100)
        Loop
        ' EndInvoke rethrows any exception the click raised on the UI thread, so a failing handler
        ' fails the test here.
        AppFixture.frmMain.EndInvoke(iarClick)
        ' Every answer given must have been used. For example, two answers with one input box
        ' leave intAnswer at 1, and the test fails.
        Assert.Equal(strAnswers.Length, intAnswer)
    End Sub

    ''' <summary>
    ''' This overload wraps a menu item's PerformClick so it goes through the same dialog-answering
    ''' loop.
    ''' </summary>
    Friend Shared Sub subClick(ByVal itmClicked As ToolStripItem, ByVal ParamArray strAnswers() As String)
        subClick(Sub() itmClicked.PerformClick(), strAnswers)
    End Sub

    ''' <summary>
    ''' This polls for up to 10 seconds for a visible form whose trimmed title equals strTitle
    ''' trimmed. The form list is read on the UI thread each time.
    ''' </summary>
    Friend Shared Function ftnWaitForForm(ByVal strTitle As String) As Form
        Dim frmFound As Form = Nothing
        Assert.True(AppFixture.ftnWaitFor(Function()
                                              frmFound = AppFixture.ftnOnUi(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(frm) frm.Visible AndAlso frm.Text.Trim = strTitle.Trim))
                                              Return frmFound IsNot Nothing
                                          End Function, 10), "No window titled " & strTitle)
        Return frmFound
    End Function

    ''' <summary>Runs xdotool (the user's mouse and keyboard on the test's display).</summary>
    Friend Shared Sub subXdotool(ByVal strArguments As String)
        ' With UseShellExecute off, the tool starts directly. WaitForExit makes sure the mouse or
        ' key action has been sent before going on.
        Using prcXdotool As Process = Process.Start(New ProcessStartInfo("xdotool", strArguments) With {.UseShellExecute = False})
            prcXdotool.WaitForExit()
        End Using
        ' The extra 300 ms gives the window time to handle the input before the caller asserts on
        ' its effect.
        Threading.Thread.Sleep(300)
    End Sub

    ''' <summary>The screen point of map cell (intX, intY).</summary>
    Friend Shared Function ftnScreenPoint(ByVal intX As Integer, ByVal intY As Integer) As Point
        ' Map cells are scaled by sngZoom into the map control's client pixels and then turned
        ' into screen coordinates. For example, cell (120, 40) at zoom 2 is client point (240,
        ' 80).
        Return AppFixture.ftnOnUi(Function() frmTop.myMap.PointToScreen(New Point(CInt(intX * sngZoom), CInt(intY * sngZoom))))
    End Function

    ''' <summary>Puts back the shipped settings, as the windows' Cancel buttons do.</summary>
    Friend Shared Sub subLoadShippedSettings()
        ' Loading goes through subClick so that any message box the load raises is dismissed
        ' instead of blocking the test.
        subClick(Sub()
                     frmTop.mnuLoadSettings_Click(Nothing, EventArgs.Empty)
                     frmTop.mnuConfigure.HideDropDown()
                 End Sub)
    End Sub

    <Fact>
    Public Sub BotChoiceHeroComPortAndBackToER1()
        ' The port is saved so the finally block can put it back after the test types COM7.
        Dim strSavedPort As String = strBotComName
        ' The Hero's scan (without a scanner) is not in the settings file.
        Dim sngSavedFOV As Single = sngScanFOV, tmcSavedOffset As typeMapCoordinate = tmcScanVectorOffset
        ' These are saved as indices 0, 1 and 2, and the finally block restores them in that
        ' order.
        Dim intSavedScan() As Integer = {intScanOffsetDegrees, intScanVectorsMaxRangeInches, intScanVectorsMinRangeInches}
        Try
            ' Choosing the Hero clears the ER1 choice; the two flags below are checked as
            ' opposites.
            subClick(frmTop.mnuHero)
            Assert.True(boolHeroSelected)
            Assert.False(boolER1Selected)
            ' The Hero's own items are offered, the ER1's power items are not.
            Assert.True(AppFixture.ftnOnUi(Function() frmTop.mnuBotComPort.Available And frmTop.mnuSteeringBiasCorrection.Available And Not frmTop.mnuPowerMoving.Available))

            ' The port typed is the one the Hero's connection opens (ftnHeroComsConfig reads
            ' strBotComName); Cancel keeps it.
            subClick(frmTop.mnuBotComPort, "COM7")
            Assert.Equal("COM7", strBotComName)
            Assert.Contains("(COM7)", AppFixture.ftnOnUi(Function() frmTop.mnuBotComPort.Text))
            ' An empty answer stands for Cancel, so the port stays at the COM7 set just before.
            subClick(frmTop.mnuBotComPort, "")
            Assert.Equal("COM7", strBotComName)

            ' Steering bias (a Hero item): not a number keeps the value, a number is rounded.
            subClick(frmTop.mnuSteeringBiasCorrection, "left")
            ' "left" is not a number, so the correction keeps its starting value of 0.
            Assert.Equal(0.0F, sngSteeringBiasOffsetCorrection)
            subClick(frmTop.mnuSteeringBiasCorrection, "2.5")
            ' A half is not rounded up: 2.5 is stored as 2.0.
            Assert.Equal(2.0F, sngSteeringBiasOffsetCorrection)

            ' Choosing ER1 again brings back its power items and hides the Hero's port item.
            subClick(frmTop.mnuER1)
            Assert.True(boolER1Selected)
            Assert.False(boolHeroSelected)
            Assert.True(AppFixture.ftnOnUi(Function() frmTop.mnuPowerMoving.Available And Not frmTop.mnuBotComPort.Available))
        Finally
            ' The Hero choice set its own speeds and scan: the shipped settings put them back.
            strBotComName = strSavedPort
            ' The scan values are restored from the copies before the settings load, because the
            ' load does not set them.
            sngScanFOV = sngSavedFOV
            tmcScanVectorOffset = tmcSavedOffset
            intScanOffsetDegrees = intSavedScan(0)
            intScanVectorsMaxRangeInches = intSavedScan(1)
            intScanVectorsMinRangeInches = intSavedScan(2)
            ' The shipped settings put back the speeds the Hero choice changed; the check after
            ' the finally block expects the ER1's planned velocity of 20.
            subLoadShippedSettings()
            ' These run after the scan values are restored, so what they compute from those values
            ' agrees with them again.
            AppFixture.subOnUi(Sub()
                                   subCalculateScanBeamAngles()
                                   subCalculateScanCalCoefficients()
                               End Sub)
            ' The Kinect scanner loop ends when it sees the Hero chosen (the Hero has no scanner),
            ' and the program starts it once: an ended loop (named thread) is started again.
            If Not Directory.GetDirectories("/proc/self/task").Any(Function(strTask) File.ReadAllText(strTask & "/comm").StartsWith("GetKinectScanVe")) Then
                ' The thread is a background thread, so it does not keep the test process alive at
                ' exit.
                Dim thrScan As New Thread(AddressOf modScanVectors.classGetScanVectors.subGetKinectScanVectors) With {.IsBackground = True}
                thrScan.Start()
            End If
        End Try
        ' These checks run after the finally block, so they verify the restore rather than the
        ' test body.
        Assert.True(boolER1Selected)
        Assert.Equal(20.0F, sngBotLinearVelocityPlanned)
    End Sub

    <Fact>
    Public Sub ParameterInputBoxesKeepWhatTheCodeRefuses()
        Try
            ' Not a number: the value stays.
            subClick(frmTop.mnuBotDiameter, "abc")
            ' A refused entry leaves the loaded diameter of 17, as the refused entries below leave
            ' the separation and velocities.
            Assert.Equal(17.0F, sngBotDiameter)
            subClick(frmTop.mnuWheelSeparation, "wide")
            Assert.Equal(38.0F, sngBotWheelSeparation)
            subClick(frmTop.mnuVelocity, "fast")
            Assert.Equal(20.0F, sngBotLinearVelocityPlanned)
            subClick(frmTop.mnuAngularVelocity, "x")
            Assert.Equal(30.0F, sngBotAngularVelocity)

            ' Out of range: accelerations of 0 or less become 1; powers outside 0..100 fall back
            ' to their defaults (60 moving, 6 stopped) after a valid value was taken.
            subClick(frmTop.mnuBotAcceleration, "-5")
            ' -5 is at or below 0, so the acceleration becomes 1 rather than keeping its old
            ' value.
            Assert.Equal(1.0F, sngBotLinearAcceleration)
            subClick(frmTop.mnuAngularAcceleration, "0")
            Assert.Equal(1.0F, sngBotAngularAcceleration)
            subClick(frmTop.mnuPowerMoving, "50")
            Assert.Equal(50, intPowerMoving)
            subClick(frmTop.mnuPowerMoving, "150")
            ' 150 is outside 0..100, so the power falls back to 60, not to the 50 set just before.
            Assert.Equal(60, intPowerMoving)
            subClick(frmTop.mnuPowerStopped, "10")
            Assert.Equal(10, intPowerStopped)
            subClick(frmTop.mnuPowerStopped, "-1")
            ' -1 is outside 0..100, so the stopped power falls back to 6, not to the 10 set just
            ' before.
            Assert.Equal(6, intPowerStopped)

            ' The API password typed is the one the API login takes.
            subClick(frmTop.mnuApiPassword, "Secret")
            ' The login line is passed with a CRLF ending, as a client would send it, and must be
            ' accepted with the new password.
            Assert.Contains("LOGIN ACCEPTED", AppFixture.ftnOnUi(Function() ftnAPICommands("login Secret" & vbCrLf, False)))
        Finally
            ' Reloading undoes every value the boxes set, including the password. The checks after
            ' the finally block prove it: 70 replaces the 1 set above.
            subLoadShippedSettings()
        End Try
        Assert.Equal(70.0F, sngBotLinearAcceleration)
        Assert.Equal("Password", strApiPassword)
    End Sub

    <Fact>
    Public Sub OptionTogglesSetWhatTheyName()
        ' The menu items and the flags in ftnFlags are in the same order, so index i of one
        ' belongs to index i of the other.
        Dim mnuOptions() As ToolStripMenuItem = {frmTop.mnuSimulatedMovement, frmTop.mnuMute, frmTop.mnuLogFileEnable, frmTop.mnuEnableBumperSwitches, frmTop.mnuGuardMode}
        ' This is a function rather than an array, so each call reads the flags afresh.
        Dim ftnFlags As Func(Of Boolean()) = Function() {boolSimulatedMovement, boolMute, boolLogFileEnable, boolEnableBumperSwitches_ER1, boolGuardMode}
        Dim boolBefore() As Boolean = ftnFlags()
        Try
            For Each mnuOption As ToolStripMenuItem In mnuOptions
                AppFixture.subOnUi(Sub() mnuOption.PerformClick())
            Next
            Dim boolAfter() As Boolean = ftnFlags()
            For intOption As Integer = 0 To mnuOptions.Length - 1
                ' Each flag must have flipped, and its item's check mark must agree with the new
                ' value.
                Assert.NotEqual(boolBefore(intOption), boolAfter(intOption))
                Assert.Equal(boolAfter(intOption), AppFixture.ftnOnUi(Function() mnuOptions(intOption).Checked))
            Next
            ' Muted, the PC voice says nothing; with the log file off, nothing is logged.
            Assert.True(boolMute And Not boolLogFileEnable)
            ' With mute on and logging off, neither text may reach the log. This is checked at the
            ' end, after the flags are put back.
            AppFixture.subOnUi(Sub()
                                   subSpeak("play phrase 'Muted words'")
                                   My.MyProject.Forms.frmDebug.subWriteLogs("Unlogged words")
                               End Sub)
        Finally
            For intOption As Integer = 0 To mnuOptions.Length - 1
                ' Only flags that still differ from the start are clicked again, so a flag the
                ' test failed to flip is not pushed away from its start state.
                If ftnFlags()(intOption) <> boolBefore(intOption) Then AppFixture.subOnUi(Sub() mnuOptions(intOption).PerformClick())
            Next
            AppFixture.subOnUi(Sub() frmTop.mnuConfigure.HideDropDown())
        End Try
        Assert.Equal(boolBefore, ftnFlags())
        Assert.DoesNotContain("Muted words", AppFixture.ftnLog())
        Assert.DoesNotContain("Unlogged words", AppFixture.ftnLog())
    End Sub

    <Fact>
    Public Sub PoseWindowShowsAndSetsThePose()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            ' The pose window is opened with a plain PerformClick and then found by its title, so
            ' no dialog answering is needed.
            AppFixture.subOnUi(Sub() frmTop.mnuBotPose.PerformClick())
            Dim frmPoseWindow As frmPose = CType(ftnWaitForForm("Bot Pose"), frmPose)
            Assert.Equal(60D, AppFixture.ftnOnUi(Function() frmPoseWindow.updnLocationX.Value))
            Assert.Equal(90D, AppFixture.ftnOnUi(Function() frmPoseWindow.updnLocationY.Value))
            AppFixture.subOnUi(Sub()
                                   ' Changing the boxes writes the pose at once, before OK: X 70
                                   ' is in tbpBotPose straight away.
                                   frmPoseWindow.updnLocationX.Value = 70
                                   frmPoseWindow.updnOrientation.Value = 360
                               End Sub)
            Assert.Equal(70S, tbpBotPose.Location.X)
            ' The heading box wraps 360 round to 0.
            Assert.Equal(0.0F, tbpBotPose.Orientation)
            Assert.Equal(0D, AppFixture.ftnOnUi(Function() frmPoseWindow.updnOrientation.Value))
            ' OK hides the window; the pose already set stays.
            AppFixture.subOnUi(Sub() frmPoseWindow.OK_Button.PerformClick())
            Assert.False(AppFixture.ftnOnUi(Function() frmPoseWindow.Visible))
        Finally
            tbpBotPose = tbpSaved
            ' The pose and the settings-changed flag are put back, so later tests do not see the
            ' edit.
            boolSettingsChanged = False
        End Try
    End Sub

    <Fact>
    Public Sub LandmarkChosenMovedAndGivenItsValidityRegionOnTheMap()
        Dim tlmSaved As typeLandMark = tlmLandMarkArray(2)
        Dim frmEdit As frmLandMarkEdit = Nothing
        Try
            subClick(frmTop.mnuLandmarkSetup)
            Dim frmConfig As frmLandmarkConfiguration = CType(ftnWaitForForm("Landmark Configuration"), frmLandmarkConfiguration)
            subClick(frmConfig.mnuLandmarks)
            frmEdit = CType(ftnWaitForForm("Landmark Edit"), frmLandMarkEdit)
            ' The two windows are placed at fixed screen points, and UpDnLM picks landmark 2 to
            ' edit.
            AppFixture.subOnUi(Sub()
                                   frmConfig.Location = New Point(820, 600)
                                   frmEdit.Location = New Point(820, 100)
                                   frmEdit.UpDnLM.Value = 2
                               End Sub)
            Dim ptBox As Point
            ' The location boxes, then a press on the map and a drag: the landmark follows.
            ptBox = AppFixture.ftnOnUi(Function() frmEdit.UpDnLocX.PointToScreen(New Point(5, 5)))
            ' The box clicked before the map press decides what the press edits; here it is the
            ' landmark's location.
            subXdotool(String.Format("mousemove {0} {1} click 1", ptBox.X, ptBox.Y))
            Dim ptDown As Point = ftnScreenPoint(120, 40), ptUp As Point = ftnScreenPoint(150, 60)
            subXdotool(String.Format("mousemove {0} {1} mousedown 1", ptDown.X, ptDown.Y))
            ' The press alone moves the landmark to cell (120, 40), and the release at (150, 60)
            ' moves it again.
            Assert.Equal(120S, tlmLandMarkArray(2).LandMarkLocation.X)
            Assert.Equal(40S, tlmLandMarkArray(2).LandMarkLocation.Y)
            subXdotool(String.Format("mousemove {0} {1} mouseup 1", ptUp.X, ptUp.Y))
            Assert.Equal(150S, tlmLandMarkArray(2).LandMarkLocation.X)
            Assert.Equal(60S, tlmLandMarkArray(2).LandMarkLocation.Y)
            ' The validity region boxes, then a drag on the map from corner to corner.
            ptBox = AppFixture.ftnOnUi(Function() frmEdit.UpDnValidX.PointToScreen(New Point(5, 5)))
            subXdotool(String.Format("mousemove {0} {1} click 1", ptBox.X, ptBox.Y))
            ptDown = ftnScreenPoint(130, 20)
            ptUp = ftnScreenPoint(180, 80)
            subXdotool(String.Format("mousemove {0} {1} mousedown 1", ptDown.X, ptDown.Y))
            subXdotool(String.Format("mousemove {0} {1} mouseup 1", ptUp.X, ptUp.Y))
            ' A drag from (130, 20) to (180, 80) gives a region at the first corner with width
            ' 180-130 = 50 and height 80-20 = 60.
            Assert.Equal(New Rectangle(130, 20, 50, 60), tlmLandMarkArray(2).LandMarkValidRegion)
            ' The editor's boxes show what the map set.
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() frmEdit.UpDnLocX.Value = 150 And frmEdit.UpDnValidHeight.Value = 60), 5))
        Finally
            tlmLandMarkArray(2) = tlmSaved
            boolSettingsChanged = False
            ' The editor is closed before the configuration window it was opened from.
            If frmEdit IsNot Nothing Then AppFixture.subOnUi(Sub() frmEdit.OK_Button.PerformClick())
            AppFixture.subOnUi(Sub() CType(ftnWaitForForm("Landmark Configuration"), frmLandmarkConfiguration).OK_Button.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub DistanceCompensationEditsAndCancelPutsBack()
        ' The three coefficients are saved as x0, x1, x2 to be compared after Cancel.
        Dim sngSaved() As Single = {sngDistanceCorrectionCoeff_x0, sngDistanceCorrectionCoeff_x1, sngDistanceCorrectionCoeff_x2}
        subClick(frmTop.mnuDistanceCompensation)
        Dim frmComp As frmDistanceComp = CType(ftnWaitForForm("Distance Compensation"), frmDistanceComp)
        AppFixture.subOnUi(Sub()
                               frmComp.updnTestDistance.Value = 10
                               frmComp.updnCoeff_x1.Value = 0.5D
                           End Sub)
        ' The bot goes half the distance commanded, so a command of 10 is sent as 20.
        Assert.Equal(0.5F, sngDistanceCorrectionCoeff_x1)
        ' The label shows the distance actually sent with two decimals: 10 / 0.5 = 20.00.
        Assert.Equal("20.00", AppFixture.ftnOnUi(Function() frmComp.lblSentDistance.Text))
        AppFixture.subOnUi(Sub() frmComp.Cancel_Button.PerformClick())
        ' Cancel puts back all three coefficients, not only the x1 that changed.
        Assert.Equal(sngSaved, {sngDistanceCorrectionCoeff_x0, sngDistanceCorrectionCoeff_x1, sngDistanceCorrectionCoeff_x2})
        Assert.False(AppFixture.ftnOnUi(Function() frmComp.Visible))
        ' This test has no finally block, so the flag is cleared here after the checks.
        boolSettingsChanged = False
    End Sub

    <Fact>
    Public Sub ScannerWindowSetsTheOffsetAndCancelPutsBack()
        subClick(frmTop.mnuScannerConfigure)
        Dim frmScanner As classScanner = CType(ftnWaitForForm("Kinect Configuration"), classScanner)
        Assert.Equal(CDec(tmcScanVectorOffset.X), AppFixture.ftnOnUi(Function() frmScanner.updnOffsetX.Value))
        AppFixture.subOnUi(Sub()
                               frmScanner.Location = New Point(820, 100)
                               frmScanner.Activate()
                               frmScanner.updnOffsetX.Focus()
                               frmScanner.updnOffsetX.Value = 4
                           End Sub)
        ' The offset is written to tmcScanVectorOffset as soon as the box changes, before any OK.
        Assert.Equal(4S, tmcScanVectorOffset.X)
        ' Cancel goes through subClick so any message box it raises is answered, and the offset
        ' returns to 0.
        subClick(Sub() frmScanner.Cancel_Button.PerformClick())
        Assert.Equal(0S, tmcScanVectorOffset.X)
        Assert.False(AppFixture.ftnOnUi(Function() frmScanner.Visible))
    End Sub

    <Fact>
    Public Sub DockWindowSetsTheDockAndCancelPutsBack()
        subClick(frmTop.mnuDockConfigure)
        Dim frmDockWindow As frmDock = CType(ftnWaitForForm("Dock"), frmDock)
        ' The window opens showing the dock at (30, 30), heading 0 and a PC trigger of 30.
        Assert.Equal({30D, 30D, 0D, 30D}, AppFixture.ftnOnUi(Function() {frmDockWindow.UpDnLocX.Value, frmDockWindow.UpDnLocY.Value, frmDockWindow.updnOrientation.Value, frmDockWindow.UpDownPCTrigger.Value}))
        Assert.Equal("11", AppFixture.ftnOnUi(Function() frmDockWindow.txtBotBatteryTrigger.Text))
        AppFixture.subOnUi(Sub()
                               ' A dock beyond the map is kept at its edge.
                               frmDockWindow.UpDnLocX.Value = 500
                               frmDockWindow.updnOrientation.Value = 90
                               ' The trailing V is accepted, and the trigger is read as 11.8.
                               frmDockWindow.txtBotBatteryTrigger.Text = "11.8V"
                               frmDockWindow.chkBackIn.Checked = True
                           End Sub)
        ' The X of 500 is clamped to the upper bound of the map array's first dimension, and the
        ' box is updated to that same value.
        Assert.Equal(CShort(UBound(byteNavigationMap, 1)), tmcDock.X)
        Assert.Equal(CDec(tmcDock.X), AppFixture.ftnOnUi(Function() frmDockWindow.UpDnLocX.Value))
        Assert.Equal(90, intDockOrientation)
        Assert.Equal(11.8F, sngDockTriggerBot)
        Assert.True(boolDockBackIn)
        subClick(Sub() frmDockWindow.Cancel_Button.PerformClick())
        ' Cancel restores the dock X of 30, heading 0, the 11 V trigger and back-in off.
        Assert.Equal(30S, tmcDock.X)
        Assert.Equal(0, intDockOrientation)
        Assert.Equal(11.0F, sngDockTriggerBot)
        Assert.False(boolDockBackIn)
    End Sub
End Class
