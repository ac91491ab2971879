''' <summary>
''' Commands reach the selected bot; the ER1 over TCP and the local RCC client through the RCC
''' stand-in (er1); the watchdog's battery check and Tools > Dock.
''' </summary>
<Collection("App")>
Public Class BotTests

    ''' <summary>Starts the RCC stand-in with the given settings and waits for the ER1 client.</summary>
    Private Shared Function ftnStartStandIn(ByVal ParamArray strSettings() As String) As Process
        Dim prcRcc As Process = Process.Start(New ProcessStartInfo("er1", String.Join(" ", strSettings)) With {.UseShellExecute = False})
        Assert.True(AppFixture.ftnWaitFor(Function() classER1Client.Connected, 30), "ER1 client connects")
        Return prcRcc
    End Function

    ''' <summary>Ends the stand-in and waits until the ER1 client has let it go.</summary>
    Private Shared Sub subStopStandIn(ByVal prcRcc As Process)
        If Not prcRcc.HasExited Then prcRcc.Kill()
        prcRcc.WaitForExit()
        AppFixture.ftnWaitFor(Function() Not classER1Client.Connected, 15)
        boolBotConnected = False
    End Sub

    Private Shared Function ftnCommand(ByVal strCommand As String) As String
        Return AppFixture.ftnOnUi(Function() ftnSendCommand(strCommand))
    End Function

    <Fact>
    Public Sub ER1OverTcpLogsInReportsAndDrivesOnTheRccOdometry()
        Dim tbpStart As typeBotPose = tbpBotPose
        ' 12.3 V is the 16-bit reading 49152; the digital port reads ff, no bumper pressed.
        Dim prcRcc As Process = ftnStartStandIn("Battery=12.3", "Digital=ff")
        Try
            Assert.True(AppFixture.ftnWaitFor(Function() classRccClient.Connected, 15), "RCC client connects")
            ' The first command logs in; it is not sent itself.
            ftnCommand("battery")
            Assert.True(boolBotConnected)
            ' Configure > Bot > Bot Select > ER1 (unchecked, then chosen) with the bot logged in: no
            ' port is searched, the status says what is chosen, and the next command logs in again.
            Assert.Equal("ER1 Configured ", AppFixture.ftnOnUi(Function()
                                                                  CType(AppFixture.frmMain, frmTorreRioTop).mnuER1.PerformClick()
                                                                  CType(AppFixture.frmMain, frmTorreRioTop).mnuER1.PerformClick()
                                                                  Return strStatusDriving
                                                              End Function))
            ftnCommand("battery")
            Assert.Equal("Bot: 12.3V", ftnCommand("battery"))
            Assert.Equal("255", ftnCommand("input digital"))
            Assert.Equal("7", ftnCommand("bumper"))
            Assert.Equal("OK 0 0", ftnCommand("position"))

            ' A drive with simulated movement off: each move goes to the RCC, which reports it
            ' done when its odometry has run it; the pose follows that odometry.
            Dim tmcTarget As typeMapCoordinate
            tmcTarget.X = 90 : tmcTarget.Y = 90
            boolStop = False
            Assert.True(AppFixture.ftnOnUi(Function() ftnDriveToDestinationTop(tbpBotPose, tmcTarget)))
            Dim strPosition() As String = ftnCommand("position").Split(" "c)
            Assert.InRange(Val(strPosition(1)), 28, 34)
            Assert.InRange(CInt(tbpBotPose.Location.X), 87, 93)
        Finally
            boolStop = True
            subStopStandIn(prcRcc)
            tbpBotPose = tbpStart
            strTypeOfMove = ""
        End Try
    End Sub

    ''' <summary>
    ''' X of the RCC's odometry, once a reply comes whole (the threads that stop a move ask for it
    ''' too, and a reply can go to one of them).
    ''' </summary>
    Private Shared Function ftnPositionX() As Single
        Dim strPosition As String = ""
        Assert.True(AppFixture.ftnWaitFor(Function()
                                              strPosition = ftnCommand("position")
                                              Return strPosition.StartsWith("OK ")
                                          End Function, 15))
        Return CSng(Val(strPosition.Split(" "c)(1)))
    End Function

    ''' <summary>
    ''' A move sent to the RCC is the move under way: the pose after a key-up stop is where the
    ''' robot stopped, and a scan with an obstacle ahead stops a forward move.
    ''' </summary>
    <Fact>
    Public Sub ER1OverTcpMoveIsTheMoveUnderWayForKeyUpAndCollisionPrediction()
        Dim tbpStart As typeBotPose = tbpBotPose
        Dim frmMain As frmTorreRioTop = CType(AppFixture.frmMain, frmTorreRioTop)
        Dim prcRcc As Process = ftnStartStandIn("Battery=12.3")
        Try
            ftnCommand("battery")
            Dim intMoves As Integer = intDrivingSequenceNumber
            ' Up arrow, released while the move runs: the stop is taken when the move's wait ends.
            frmMain.BeginInvoke(New Action(Sub() MainWindowTests.subRaise(frmMain, "OnKeyDown", New KeyEventArgs(Keys.Up))))
            Assert.True(AppFixture.ftnWaitFor(Function() tmiMoveInfo.boolBotIsMoving And tmiMoveInfo.tomTypeOfMove = TypeOfMove.FWD, 10), "the move is under way")
            Thread.Sleep(1500)
            frmMain.BeginInvoke(New Action(Sub() MainWindowTests.subRaise(frmMain, "OnKeyUp", New KeyEventArgs(Keys.Up))))
            ' The move ends (after the key-up's stop, taken in its wait) and the key's handler takes its pose.
            Assert.True(AppFixture.ftnWaitFor(Function() intDrivingSequenceNumber > intMoves, 30))
            Thread.Sleep(1000)
            Dim sngStopped As Single = ftnPositionX()
            Assert.InRange(sngStopped, 30, 70)
            Assert.InRange(tbpBotPose.Location.X - tbpStart.Location.X, sngStopped - 10, sngStopped + 10)

            ' A forward move toward an obstacle 22 inches ahead in every scan.
            Dim tbpPose As typeBotPose = tbpBotPose
            subConnectKinect(ftnWriteDepthFrame("a", tbpPose, Function(intBeam, sngRange) If(intBeam > 280 And intBeam < 360, 22, sngRange)))
            Dim intPredicted As Integer = ftnLogLines("/// Collision Predicted")
            Dim intLogStart As Integer = AppFixture.ftnLog().Length
            boolStop = False
            AppFixture.ftnOnUi(Function() ftnBotFwdDistance(tbpPose, 40))
            Assert.True(AppFixture.ftnWaitFor(Function() ftnLogLines("/// Collision Predicted") > intPredicted, 10))
            Assert.InRange(ftnPositionX() - sngStopped, 0, 8)
            ' The scanner's stop and the move's wait take turns on the connection, and a move with
            ' the Kinect connected ends at its "move done": no bump read, no reply missed.
            Thread.Sleep(1500)
            AppFixture.ftnOnUi(Function() ftnBotFwdDistance(tbpBotPose, -10))
            Dim strLog As String = AppFixture.ftnLog().Substring(intLogStart)
            Assert.DoesNotContain("Collision Detected", strLog)
            Assert.DoesNotContain("Bot Communication Timeout", strLog)
        Finally
            subRemoveKinect()
            boolStop = True
            subStopStandIn(prcRcc)
            subEndMove(tbpStart)
        End Try
    End Sub

    <Fact>
    Public Sub SendCommandHandsEachCommandToTheSelectedBotAndSpeechToThePC()
        Dim intLogStart As Integer = AppFixture.ftnLog().Length
        Try
            ' Hero: its battery is not measured and always reads 12.0 V.
            boolER1Selected = False : boolHeroSelected = True
            strStatusBotVoltage = ""
            Assert.Equal("Bot: 12.0V", ftnCommand("battery"))
            ' GBot and the ER1's motor board (no ER1 reached over TCP) answer "pose" from their own
            ' odometry, which the older path does not know.
            boolHeroSelected = False : boolGBotSelected = True
            Assert.StartsWith("OK 60 90", ftnCommand("pose"))
            boolGBotSelected = False : boolER1Selected = True
            Assert.StartsWith("OK 60 90", ftnCommand("pose"))
            ' RoboRealm's camera-tracked bot gives its position in the ER1's form.
            boolER1Selected = False : boolRoboRealmBotSelected = True
            Assert.Equal("OK 60 90", ftnCommand("position"))
            boolRoboRealmBotSelected = False : boolER1Selected = True
            ' ftnBotStop hands its holding power to the board as "stop <power>".
            boolDebugER1IF = True
            AppFixture.ftnOnUi(Function() ftnBotStop(tbpBotPose, 20))
            Assert.Contains("Sent to Bot:    stop 20", AppFixture.ftnLog().Substring(intLogStart))
            ' Speech goes to the PC's voice whatever bot is selected.
            boolER1Selected = False : boolHeroSelected = True
            Assert.Equal("OK", ftnCommand("play phrase 'Hello there'"))
            Assert.Contains("Speech:  Hello there", AppFixture.ftnLog().Substring(intLogStart))
        Finally
            boolDebugER1IF = False
            boolHeroSelected = False : boolGBotSelected = False : boolRoboRealmBotSelected = False : boolER1Selected = True
            boolStop = True
            strTypeOfMove = ""
        End Try
    End Sub

    <Fact>
    Public Sub LocalRccClientLogsInAndQueuesTheObjectsTheRccRecognizes()
        Dim strObjects As String = Path.GetFullPath("objects_seen.txt")
        File.WriteAllText(strObjects, "object ""Dock"" 70 100 320 200 150" & vbLf)
        Dim prcRcc As Process = ftnStartStandIn("ObjectsFile=" & strObjects, "ObjectInterval=200")
        Try
            boolEnableLocalRCC = True
            Assert.True(AppFixture.ftnWaitFor(Function() classLRCCClient.Connected, 15), "local RCC client connects")
            ' The RCC sends object lines only to a client that logged in and asked for them; a
            ' stopped bot takes none from the queue.
            boolStop = False
            AppFixture.subOnUi(Sub() subStartImageRecognition())
            Dim strObject As String = ""
            Assert.True(AppFixture.ftnWaitFor(Function()
                                                  strObject = ftnGetNextObject()
                                                  Return strObject <> ""
                                              End Function, 15), "an object line is queued")
            Assert.StartsWith("object ""Dock"" 70 100 320 200 150", strObject)
        Finally
            AppFixture.subOnUi(Sub() subEndImageRecognition())
            boolStop = True
            boolEnableLocalRCC = False
            subStopStandIn(prcRcc)
            File.Delete(strObjects)
        End Try
    End Sub

    <Fact>
    Public Sub RccStartsAsItsSettingNamesAndIsClosedAtExit()
        Dim strProgram As String = strRccProgram
        Try
            ' A program that cannot be started is reported, not thrown.
            strRccProgram = "no-such-rcc"
            Assert.False(ftnStartRcc())
            strRccProgram = "er1"
            Assert.True(ftnStartRcc())
            Assert.True(AppFixture.ftnWaitFor(Function() classER1Client.Connected, 30), "the RCC it started answers")
            AppFixture.subOnUi(Sub() CType(AppFixture.frmMain, frmTorreRioTop).subCloseRcc())
            Assert.True(AppFixture.ftnWaitFor(Function() Process.GetProcessesByName("er1").Length = 0, 10))
        Finally
            strRccProgram = strProgram
            AppFixture.ftnWaitFor(Function() Not classER1Client.Connected, 15)
            boolBotConnected = False
        End Try
    End Sub

    <Fact>
    Public Sub ToolsDockDrivesToTheDockAndReportsDocked()
        Dim tbpStart As typeBotPose = tbpBotPose
        Dim frmMain As frmTorreRioTop = CType(AppFixture.frmMain, frmTorreRioTop)
        Dim intLogStart As Integer = AppFixture.ftnLog().Length
        Try
            boolSimulatedMovement = True
            AppFixture.subOnUi(Sub() frmMain.mnuDock.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnLog().Substring(intLogStart).Contains("Speech:  Docking Completed."), 120), "docking completed")
            Assert.Equal("DOCKED", strStatusDriving)
            Assert.Equal(tmcDock.X, tbpBotPose.Location.X)
            Assert.Equal(tmcDock.Y, tbpBotPose.Location.Y)
            ' The dock's thread marks the bot docked once the phrase is given (a simulated command
            ' takes a second), and then ends.
            Threading.Thread.Sleep(3000)
            Assert.True(boolDocked)
        Finally
            boolSimulatedMovement = False
            boolStop = True
            AppFixture.ftnWaitFor(Function() Not boolDrivingToDestination, 30)
            boolDock = False : boolDocked = False
            tbpBotPose = tbpStart
            strTypeOfMove = ""
        End Try
    End Sub

    <Fact>
    Public Sub WatchdogSendsTheBotToTheDockWhenItsBatteryRunsLow()
        Dim tbpStart As typeBotPose = tbpBotPose
        Dim frmMain As frmTorreRioTop = CType(AppFixture.frmMain, frmTorreRioTop)
        ' 10 V is below the shipped trigger of 11 V.
        Dim prcRcc As Process = ftnStartStandIn("Battery=10")
        Dim intLogStart As Integer = AppFixture.ftnLog().Length
        Try
            ftnCommand("battery")
            Assert.Equal("Bot: 10.0V", ftnCommand("battery"))
            ' In simulated movement a low battery does not send the bot to the dock.
            boolSimulatedMovement = True
            AppFixture.subOnUi(Sub() frmMain.timerWatchDog.Interval = 100)
            Assert.True(AppFixture.ftnWaitFor(Function() frmMain.timerWatchDog.Interval = 60000, 30), "watchdog ticks")
            Assert.False(boolDock)
            boolSimulatedMovement = False
            AppFixture.subOnUi(Sub() frmMain.timerWatchDog.Interval = 100)
            Assert.True(AppFixture.ftnWaitFor(Function() boolDock, 30), "watchdog starts docking")
            Assert.Contains("timerWatchDog_Tick:  Low Voltage. 10", AppFixture.ftnLog().Substring(intLogStart))
            ' The first leg of the dock: a drive through the RCC to the pre-dock point.
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnLog().Substring(intLogStart).Contains("Drive to new destination: 21, 30"), 60))
        Finally
            boolStop = True
            AppFixture.ftnWaitFor(Function() AppFixture.ftnLog().Substring(intLogStart).Contains("Speech:  By your command."), 60)
            boolSimulatedMovement = False
            boolDock = False : boolDocked = False
            subStopStandIn(prcRcc)
            tbpBotPose = tbpStart
            strTypeOfMove = ""
        End Try
    End Sub

    <Fact>
    Public Sub SerialFramesAndRepliesDecode()
        ' ER1 and GBot boards: address, checksum, 0, opcode, data; all bytes add to 0 mod 256.
        Assert.Equal(New Byte() {1, 7, 0, &HF8, 0, 0, 0, 0, 0, 0}, ftnSerialFrame(1, &HF8, 0, 0, 0, 0, 0, 0))
        Assert.Equal(0, ftnSerialFrame(&H21, &HB4, 200, 100, 50, 0, 0, 9).Sum(Function(b) CInt(b)) Mod 256)
        ' Hero: hex replies behind its prompt.
        Assert.Equal(63, ftnConvertHexStringToInteger(">3F", 2))
        Assert.Equal(26, ftnConvertHexStringToInteger("> 1A", 2))
        ' URG: three characters a reading, each less 48 a 6-bit digit; a short reply reads 0s.
        Dim lstRange As List(Of Integer) = classGetScanVectors.ftnDecodeStr(New String("0"c, 1974) & "0@0" & "1?0")
        Assert.Equal(661, lstRange.Count)
        Assert.Equal(New Integer() {1024, 5056}, lstRange.Skip(658).Take(2).ToArray())
        Dim lstShort As List(Of Integer) = classGetScanVectors.ftnDecodeStr("0@0")
        Assert.All(lstShort, Sub(intRange) Assert.Equal(0, intRange))
        ' As many as the scanner loop reads, up to its index 660.
        Assert.True(lstShort.Count > 660)
    End Sub

End Class
