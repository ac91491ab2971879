''' <summary>
''' Jobs of the main window as a user runs them: settings, maps, the log, placing the bot,
''' driving to a destination, manual keys, stop and pause.
''' </summary>
<Collection("App")>
Public Class MainWindowTests
    Private Shared ReadOnly Property frmTop As frmTorreRioTop
        Get
            Return CType(AppFixture.frmMain, frmTorreRioTop)
        End Get
    End Property

    ''' <summary>
    ''' Runs a window event (OnClick, OnMouseDown, ...) the way a user's action raises it.
    ''' </summary>
    Friend Shared Sub subRaise(ByVal ctlTarget As Control, ByVal strOnEvent As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(strOnEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctlTarget, New Object() {e})
    End Sub

    ''' <summary>
    ''' Starts a menu item, answers the file dialog it opens with strFile and waits for the item
    ''' to finish.
    ''' </summary>
    Private Shared Sub subAnswerFileDialog(ByVal mnuItem As ToolStripMenuItem, ByVal strFile As String)
        Dim boolDone As Boolean = False
        AppFixture.frmMain.BeginInvoke(New Action(Sub()
                                                      mnuItem.PerformClick()
                                                      boolDone = True
                                                  End Sub))
        Dim frmDialog As Form = Nothing
        Assert.True(AppFixture.ftnWaitFor(Function()
                                              frmDialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f.AcceptButton Is Button AndAlso f.Controls.OfType(Of ComboBox)().Any())
                                              Return frmDialog IsNot Nothing
                                          End Function, 30))
        frmDialog.Invoke(New Action(Sub()
                                        frmDialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = strFile
                                        frmDialog.AcceptButton.PerformClick()
                                    End Sub))
        Assert.True(AppFixture.ftnWaitFor(Function() boolDone, 120))
    End Sub

    ''' <summary>
    ''' A click of the left button on map cell (intX, intY): the pointer is put there, then the
    ''' map gets the button down and up.
    ''' </summary>
    Private Shared Sub subClickMap(ByVal intX As Integer, ByVal intY As Integer)
        AppFixture.subOnUi(Sub()
                               Cursor.Position = frmTop.myMap.PointToScreen(New Point(CInt(Int(intX * sngZoom)), CInt(Int(intY * sngZoom))))
                               Dim eClick As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
                               subRaise(frmTop.myMap, "OnMouseDown", eClick)
                               subRaise(frmTop.myMap, "OnMouseUp", eClick)
                           End Sub)
    End Sub

    Private Shared Function ftnMap(ByVal intWidth As Integer, ByVal intHeight As Integer) As Bitmap
        Dim bmpTest As New Bitmap(intWidth, intHeight)
        Using g As Graphics = Graphics.FromImage(bmpTest)
            g.Clear(Color.White)
            g.DrawRectangle(New Pen(Color.Black, 2), 1, 1, intWidth - 2, intHeight - 2)
        End Using
        Return bmpTest
    End Function

    <Fact>
    Public Sub SettingsSavedComeBackOnLoad()
        Dim strSaved As String = Path.GetFullPath("MainWindowTestSettings.xml")
        Dim strShipped As String = File.ReadAllText("TorreRio_Settings.xml")
        File.Delete(strSaved)
        Try
            ' What the main window's menus set.
            AppFixture.subOnUi(Sub()
                                   boolGBotSelected = True : boolER1Selected = False : boolHeroSelected = False
                                   intPowerMoving = 71 : intPowerStopped = 9 : sngBotWheelSeparation = 41.5
                                   sngBotLinearVelocityPlanned = 17 : sngBotLinearVelocityMax = 17
                                   sngBotLinearAcceleration = 33 : sngBotAngularVelocity = 22 : sngBotAngularAcceleration = 44
                                   sngSteeringBiasOffsetCorrection = 3 : strApiPassword = "test secret"
                                   frmTop.mnuSimulatedMovement.PerformClick()
                                   frmTop.mnuMute.PerformClick()
                                   frmTop.mnuEnableBumperSwitches.PerformClick()
                                   frmTop.mnuConfigure.HideDropDown()
                               End Sub)
            subAnswerFileDialog(frmTop.mnuSaveSettingsFileSelect, strSaved)
            AppFixture.subOnUi(Sub() frmTop.mnuSaveSettings.PerformClick())
            Dim subCheck As Action = Sub()
                                         Assert.True(boolGBotSelected)
                                         Assert.False(boolER1Selected)
                                         Assert.Equal(71, intPowerMoving)
                                         Assert.Equal(9, intPowerStopped)
                                         Assert.Equal(41.5F, sngBotWheelSeparation)
                                         Assert.Equal(17.0F, sngBotLinearVelocityPlanned)
                                         Assert.Equal(33.0F, sngBotLinearAcceleration)
                                         Assert.Equal(22.0F, sngBotAngularVelocity)
                                         Assert.Equal(44.0F, sngBotAngularAcceleration)
                                         Assert.Equal(3.0F, sngSteeringBiasOffsetCorrection)
                                         Assert.Equal("test secret", strApiPassword)
                                         Assert.True(boolSimulatedMovement And frmTop.mnuSimulatedMovement.Checked)
                                         Assert.True(boolMute And frmTop.mnuMute.Checked)
                                         Assert.False(boolEnableBumperSwitches_ER1 Or frmTop.mnuEnableBumperSwitches.Checked)
                                         Assert.True(frmTop.mnuGBot.Checked)
                                     End Sub
            Dim subScramble As Action = Sub()
                                            boolGBotSelected = False : boolER1Selected = True
                                            intPowerMoving = 50 : intPowerStopped = 5 : sngBotWheelSeparation = 30
                                            sngBotLinearVelocityMax = 10 : sngBotLinearAcceleration = 10 : sngBotAngularVelocity = 10
                                            sngBotAngularAcceleration = 10 : sngSteeringBiasOffsetCorrection = 0 : strApiPassword = "x"
                                            boolSimulatedMovement = False : boolMute = False : boolEnableBumperSwitches_ER1 = True
                                        End Sub
            ' Load settings (file select) brings back what Save settings (file select) wrote.
            AppFixture.subOnUi(subScramble)
            subAnswerFileDialog(frmTop.mnuLoadSettingsFileSelect, strSaved)
            AppFixture.subOnUi(subCheck)
            ' Load settings brings back what Save settings wrote to TorreRio_Settings.xml.
            AppFixture.subOnUi(subScramble)
            AppFixture.subOnUi(Sub() frmTop.mnuLoadSettings.PerformClick())
            AppFixture.subOnUi(subCheck)
        Finally
            File.WriteAllText("TorreRio_Settings.xml", strShipped)
            AppFixture.subOnUi(Sub() frmTop.mnuLoadSettings.PerformClick())
            boolSettingsChanged = False
        End Try
    End Sub

    <Fact>
    Public Sub OpenedMapIsWhatThePlannerUses()
        ' A map larger than the shipped one: a wall down the middle with a door (y 60 to 99), and
        ' a no-go block (green byte 1) across the straight way from the start to the door.
        Dim strMap As String = Path.GetFullPath("MainWindowTestMap.bmp")
        Dim strSaved As String = Path.GetFullPath("MainWindowTestSavedMap.bmp")
        Using bmpTest As Bitmap = ftnMap(240, 180)
            Using g As Graphics = Graphics.FromImage(bmpTest)
                g.FillRectangle(Brushes.Black, 118, 0, 4, 60)
                g.FillRectangle(Brushes.Black, 118, 100, 4, 80)
                g.FillRectangle(New SolidBrush(Color.FromArgb(255, 1, 1)), 80, 35, 20, 40)
            End Using
            bmpTest.Save(strMap, Imaging.ImageFormat.Bmp)
        End Using
        File.Delete(strSaved)
        File.Delete("programs_started.txt")
        Try
            ' As at the start, before any map has been turned into the planner's array.
            intBufferSpaceMaxSize = 0
            subAnswerFileDialog(frmTop.mnuOpenMap, strMap)
            Assert.Equal(strMap, strMapFileName)
            Assert.Equal(240, intMapWidth)
            Dim tmcStart As typeMapCoordinate = ftnConvertToTMC(60, 40)
            Dim tmcEnd As typeMapCoordinate = ftnConvertToTMC(180, 40)
            ' The planner runs only out of STOP mode, as after picDestination.
            boolStop = False
            AppFixture.subOnUi(Sub()
                                   subGeneratePathMatrix()
                                   Assert.True(ftnGeneratePathCosts(tmcEnd, tmcStart))
                               End Sub)
            ' The planned path, cell by cell from the start, reaches the destination and keeps off
            ' the no-go block and a bot's radius away from every wall.
            Dim tmcCell As typeMapCoordinate = tmcStart
            For intStep As Integer = 1 To 1000
                If ftnMapLocationsEqual(tmcCell, tmcEnd) Then Exit For
                tmcCell = ftnLowestValueNeighbor(tmcCell)
                Assert.False(boolNoGo(tmcCell.X, tmcCell.Y), "no-go cell " & tmcCell.X & ", " & tmcCell.Y)
                Assert.True(intDistanceFromWallSquaredArray(intBestParticle, tmcCell.X, tmcCell.Y) > sngBotRadiusSquared, "near a wall " & tmcCell.X & ", " & tmcCell.Y)
            Next
            Assert.True(ftnMapLocationsEqual(tmcCell, tmcEnd))

            subAnswerFileDialog(frmTop.mnuSaveMap, strSaved)
            Using bmpSaved As New Bitmap(strSaved)
                Assert.Equal(Color.FromArgb(255, 1, 1).ToArgb, bmpSaved.GetPixel(90, 50).ToArgb)
                Assert.Equal(Color.Black.ToArgb, bmpSaved.GetPixel(120, 50).ToArgb)
            End Using

            ' Edit map opens the map in the editor, then opens it again once the editor is closed.
            subAnswerFileDialog(frmTop.mnuEditMap, "TorreRio_Map.bmp")
            Assert.Contains("mspaint " & Path.GetFullPath("TorreRio_Map.bmp"), File.ReadAllText("programs_started.txt"))
            Assert.Equal(200, intMapWidth)
            ' The GUI ticks of its wait drew the old map and left the timer running.
            Assert.True(AppFixture.ftnOnUi(Function() frmTop.timerGUI.Enabled))
        Finally
            boolStop = True
            AppFixture.subOnUi(Sub() frmTop.subOpenMap("TorreRio_Map.bmp"))
        End Try
    End Sub

    <Fact>
    Public Sub NewLogAndOpenLog()
        Dim strOld As String = AppFixture.ftnLog()
        File.Delete("programs_started.txt")
        Try
            ' New log: the old log is gone and the next line starts a new one where the program
            ' started.
            AppFixture.subOnUi(Sub() frmTop.mnuNewLog.PerformClick())
            Assert.False(File.Exists("TorreRio_Log.txt"))
            AppFixture.subOnUi(Sub() Global.My.MyProject.Forms.frmDebug.subWriteLogs("Test: first line of the new log"))
            Assert.StartsWith("Test: first line of the new log", AppFixture.ftnLog())
            ' Open log: the log opens in the viewer.
            AppFixture.subOnUi(Sub() frmTop.mnuOpenMapLog.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() File.Exists("programs_started.txt"), 10))
            Assert.Contains("notepad TorreRio_Log.txt", File.ReadAllText("programs_started.txt"))
        Finally
            File.WriteAllText("TorreRio_Log.txt", strOld & AppFixture.ftnLog())
        End Try
    End Sub

    <Fact>
    Public Sub PlaceTheBotAndSetItsHeading()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            AppFixture.subOnUi(Sub() subRaise(frmTop.picBot, "OnClick", EventArgs.Empty))
            ' A click on a free cell puts the bot there.
            subClickMap(150, 30)
            Assert.Equal(150S, tbpBotPose.Location.X)
            Assert.Equal(30S, tbpBotPose.Location.Y)
            ' A click on a wall, or nearer a wall than the bot's radius, leaves it where it was.
            subClickMap(110, 80)
            subClickMap(150, 5)
            Assert.Equal(150S, tbpBotPose.Location.X)
            Assert.Equal(30S, tbpBotPose.Location.Y)
            AppFixture.subOnUi(Sub() subRaise(frmTop.picBot, "OnClick", EventArgs.Empty))
            ' The orientation box turns the bot.
            AppFixture.subOnUi(Sub()
                                   frmTop.updnOrientation.Focus()
                                   frmTop.updnOrientation.Value = 135
                               End Sub)
            Assert.Equal(135S, tbpBotPose.Orientation)
            ' A value that rolls over to the heading the bot has (360 at 0) leaves the box taking
            ' the next.
            For Each intValue As Integer In {0, 360, 90}
                AppFixture.subOnUi(Sub()
                                       frmTop.updnOrientation.Focus()
                                       frmTop.updnOrientation.Value = intValue
                                   End Sub)
            Next
            Assert.Equal(90S, tbpBotPose.Orientation)
        Finally
            AppFixture.subOnUi(Sub()
                                   frmTop.myMap.Focus()
                                   tbpBotPose = tbpSaved
                               End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the drive that a click on the map started to end, and returns what the status
    ''' line said meanwhile.
    ''' </summary>
    Private Shared Function ftnStatusesWhileDriving() As List(Of String)
        Dim lstStatus As New List(Of String)
        Assert.True(AppFixture.ftnWaitFor(Function() boolDrivingToDestination, 30))
        Assert.True(AppFixture.ftnWaitFor(Function()
                                              Dim strNow As String = AppFixture.ftnOnUi(Function() frmTop.StatusDriving.Text)
                                              If lstStatus.LastOrDefault() <> strNow Then lstStatus.Add(strNow)
                                              Return Not boolDrivingToDestination
                                          End Function, 300))
        Thread.Sleep(500)
        lstStatus.Add(AppFixture.ftnOnUi(Function() frmTop.StatusDriving.Text))
        Return lstStatus
    End Function

    <Fact>
    Public Sub DriveToAChosenDestination()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            AppFixture.subOnUi(Sub()
                                   frmTop.mnuSimulatedMovement.PerformClick()
                                   frmTop.mnuConfigure.HideDropDown()
                                   subRaise(frmTop.picDestination, "OnClick", EventArgs.Empty)
                               End Sub)
            ' From 60, 90 in the left room to the upper right room, through the door.
            subClickMap(150, 35)
            Dim lstStatus As List(Of String) = ftnStatusesWhileDriving()
            Assert.True(ftnDistanceBetweenLocations(tbpBotPose.Location, ftnConvertToTMC(150, 35)) <= sngBotDiameter / 3, tbpBotPose.Location.X & ", " & tbpBotPose.Location.Y)
            Assert.Contains(lstStatus, Function(s) s.Contains("Driving: move"))
            Assert.Contains("Finished Driving", lstStatus.Last())

            ' A destination inside a wall has no path: the drive ends where it started.
            AppFixture.subOnUi(Sub() subRaise(frmTop.picDestination, "OnClick", EventArgs.Empty))
            subClickMap(110, 80)
            lstStatus = ftnStatusesWhileDriving()
            Assert.Contains(lstStatus, Function(s) s.Contains("Invalid Destination"))
            Assert.True(ftnDistanceBetweenLocations(tbpBotPose.Location, ftnConvertToTMC(150, 35)) <= sngBotDiameter / 3)
        Finally
            AppFixture.subOnUi(Sub()
                                   frmTop.mnuSimulatedMovement.PerformClick()
                                   frmTop.mnuConfigure.HideDropDown()
                                   boolStop = True
                                   tbpBotPose = tbpSaved
                               End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub ArrowKeysStopAndPause()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            AppFixture.subOnUi(Sub()
                                   frmTop.mnuSimulatedMovement.PerformClick()
                                   frmTop.mnuConfigure.HideDropDown()
                               End Sub)
            ' Up arrow: the bot drives ahead (orientation 0, along X) and comes to rest.
            AppFixture.frmMain.BeginInvoke(New Action(Sub() subRaise(frmTop, "OnKeyDown", New KeyEventArgs(Keys.Up))))
            Thread.Sleep(2500)
            AppFixture.frmMain.BeginInvoke(New Action(Sub() subRaise(frmTop, "OnKeyUp", New KeyEventArgs(Keys.Up))))
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() tbpBotPose.Location.X > tbpSaved.Location.X AndAlso Not tmiMoveInfo.boolBotIsMoving), 30))
            Dim tbpKeyUp As typeBotPose = tbpBotPose
            Thread.Sleep(2000)
            Assert.Equal(tbpKeyUp.Location.X, tbpBotPose.Location.X)
            ' Left arrow turns it.
            AppFixture.frmMain.BeginInvoke(New Action(Sub() subRaise(frmTop, "OnKeyDown", New KeyEventArgs(Keys.Left))))
            Thread.Sleep(1500)
            AppFixture.frmMain.BeginInvoke(New Action(Sub() subRaise(frmTop, "OnKeyUp", New KeyEventArgs(Keys.Left))))
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() tbpBotPose.Orientation > 0 AndAlso Not tmiMoveInfo.boolBotIsMoving), 30))

            ' picPause holds a drive between moves and lets it go on; picStop ends it.
            AppFixture.subOnUi(Sub() subRaise(frmTop.picDestination, "OnClick", EventArgs.Empty))
            subClickMap(150, 35)
            Assert.True(AppFixture.ftnWaitFor(Function() boolDrivingToDestination, 30))
            Thread.Sleep(3000)
            AppFixture.subOnUi(Sub() subRaise(frmTop.picPause, "OnDoubleClick", EventArgs.Empty))
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() frmTop.StatusDriving.Text).StartsWith(" PAUSED"), 30))
            Dim tbpPaused As typeBotPose = tbpBotPose
            Thread.Sleep(3000)
            Assert.True(ftnMapLocationsEqual(tbpPaused.Location, tbpBotPose.Location))
            AppFixture.subOnUi(Sub() subRaise(frmTop.picPause, "OnDoubleClick", EventArgs.Empty))
            Assert.True(AppFixture.ftnWaitFor(Function() Not ftnMapLocationsEqual(tbpPaused.Location, tbpBotPose.Location), 30))
            AppFixture.subOnUi(Sub() subRaise(frmTop.picStop, "OnDoubleClick", EventArgs.Empty))
            Assert.True(AppFixture.ftnWaitFor(Function() Not boolDrivingToDestination, 30))
            Assert.True(boolStop)
            Assert.True(ftnDistanceBetweenLocations(tbpBotPose.Location, ftnConvertToTMC(150, 35)) > sngBotDiameter)
        Finally
            AppFixture.subOnUi(Sub()
                                   frmTop.mnuSimulatedMovement.PerformClick()
                                   frmTop.mnuConfigure.HideDropDown()
                                   boolStop = True
                                   boolPause = False
                                   tbpBotPose = tbpSaved
                               End Sub)
        End Try
    End Sub
End Class
