''' <summary>
''' Depth frames for the Kinect stand-in, made at test time from the shipped map and a chosen pose
''' with the program's own geometry: beam i of the scanner loop reads column 639 - i of row 320,
''' looks along trvScanVectors(i).sngAngle from the pose and turns depth into range with
''' sngScannerCalCoefficients(i). Also the Kinect's connect and disconnect around a test.
''' </summary>
Friend Module modDepthFrames
    Private boolWall(,) As Boolean

    Friend Function ftnPose(ByVal intX As Short, ByVal intY As Short, ByVal intOrientation As Short, Optional ByVal intUncertainty As Short = 0) As typeBotPose
        ftnPose.Location = ftnConvertToTMC(intX, intY)
        ftnPose.Orientation = intOrientation
        ftnPose.LocationUncertainty = ftnConvertToTMC(intUncertainty, intUncertainty)
        ftnPose.OrientationUncertainty = intUncertainty
    End Function

    ''' <summary>Range from the pose's sensor along the beam to the first wall pixel of the shipped map.</summary>
    Friend Function ftnWallRange(ByVal tbpPose As typeBotPose, ByVal sngAngle As Single) As Single
        If boolWall Is Nothing Then
            Using bmpShipped As New Bitmap("TorreRio_Map.bmp")
                ReDim boolWall(bmpShipped.Width - 1, bmpShipped.Height - 1)
                For intX As Integer = 0 To bmpShipped.Width - 1
                    For intY As Integer = 0 To bmpShipped.Height - 1
                        boolWall(intX, intY) = bmpShipped.GetPixel(intX, intY).G = 0
                    Next
                Next
            End Using
        End If
        Dim tbpSensor As typeBotPose = tbpPose
        tbpSensor.Location = ftnLocationFromEstimatedPose(tbpPose, tmcScanVectorOffset)
        Dim trvBeam As typeRangeVector
        trvBeam.sngAngle = sngAngle
        For trvBeam.sngRange = 1 To 250 Step 0.25
            Dim tmcEnd As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpSensor, trvBeam)
            If boolWall(tmcEnd.X, tmcEnd.Y) Then Return trvBeam.sngRange
        Next
        Return 0
    End Function

    ''' <summary>The range the scanner loop makes of beam intBeam in the frame of the pose.</summary>
    Friend Function ftnBeamRange(ByVal tbpPose As typeBotPose, ByVal intBeam As Integer) As Single
        Return ftnWallRange(tbpPose, trvScanVectors(intBeam).sngAngle)
    End Function

    ''' <summary>
    ''' Writes one frame file (the stand-in plays the folder's files in name order) for the pose.
    ''' ftnRange, given the beam and its wall range, may change the range (something in the way, a
    ''' scan that fits nowhere). Returns the ranges written.
    ''' </summary>
    Friend Function ftnWriteDepthFrame(ByVal strName As String, ByVal tbpPose As typeBotPose, Optional ByVal ftnRange As Func(Of Integer, Single, Single) = Nothing) As Single()
        Dim sngRanges(639) As Single
        Dim bytHeader() As Byte = Text.Encoding.ASCII.GetBytes("P5 640 480 65535" & vbLf)
        Dim bytFrame(bytHeader.Length + 640 * 480 * 2 - 1) As Byte
        bytHeader.CopyTo(bytFrame, 0)
        For intBeam As Integer = 0 To 639
            sngRanges(intBeam) = ftnBeamRange(tbpPose, intBeam)
            If ftnRange IsNot Nothing Then sngRanges(intBeam) = ftnRange(intBeam, sngRanges(intBeam))
            Dim intDepth As Integer = CInt(Math.Min(sngRanges(intBeam) / sngScannerCalCoefficients(intBeam), 32767))
            Dim intByte As Integer = bytHeader.Length + (640 * 320 + 639 - intBeam) * 2
            bytFrame(intByte) = CByte(intDepth >> 8)
            bytFrame(intByte + 1) = CByte(intDepth And 255)
        Next
        IO.Directory.CreateDirectory(Microsoft.Kinect.KinectSensor.DepthFolder)
        IO.File.WriteAllBytes(IO.Path.Combine(Microsoft.Kinect.KinectSensor.DepthFolder, strName & ".pgm"), bytFrame)
        Return sngRanges
    End Function

    ''' <summary>True once the scanner loop's latest scan holds these ranges (within half an inch).</summary>
    Friend Function ftnScanIs(ByVal sngRanges() As Single) As Boolean
        For intBeam As Integer = 0 To 639 Step 5
            Dim sngExpected As Single = If(sngRanges(intBeam) > intScanVectorsMaxRangeInches, 0, sngRanges(intBeam))
            If Math.Abs(trvScanVectors(intBeam).sngRange - sngExpected) > 0.5 Then Return False
        Next
        Return True
    End Function

    ''' <summary>Connects the Kinect as the start does (frames must be in place) and waits for that scan.</summary>
    Friend Sub subConnectKinect(ByVal sngRanges() As Single)
        Assert.True(AppFixture.ftnOnUi(Function() ftnKinectInitializeTop()))
        Assert.True(AppFixture.ftnWaitFor(Function() ftnScanIs(sngRanges), 10))
    End Sub

    ''' <summary>
    ''' Leaves the scanner as the start found it: no frame files, no sensor. Unplugged: the scanner
    ''' loop, no longer connected, tries to connect again, finds no sensor and lets it go.
    ''' </summary>
    Friend Sub subRemoveKinect()
        If IO.Directory.Exists(Microsoft.Kinect.KinectSensor.DepthFolder) Then IO.Directory.Delete(Microsoft.Kinect.KinectSensor.DepthFolder, True)
        boolKinectConnected = False
        Assert.True(AppFixture.ftnWaitFor(Function() K_Sensor Is Nothing, 10))
    End Sub

    ''' <summary>Leaves the move state as the start found it.</summary>
    Friend Sub subEndMove(ByVal tbpPose As typeBotPose)
        boolBotIsMoving = False
        strTypeOfMove = ""
        ftnSetMoveInfo(TypeOfMove.HALT, tbpPose, tbpPose, False)
        tbpBotPose = tbpPose
        tbpStartingPose = tbpPose
        tbpTargetPoseGlobal = tbpPose
        boolStop = True
    End Sub

    Friend Function ftnLogLines(ByVal strText As String) As Integer
        Return AppFixture.ftnLog().Split(ControlChars.Lf).Count(Function(strLine) strLine.Contains(strText))
    End Function

    ''' <summary>Configure > Options > Simulated movement, and the menu it leaves open closed again.</summary>
    Friend Sub subToggleSimulatedMovement()
        AppFixture.subOnUi(Sub()
                               frmTop.mnuSimulatedMovement.PerformClick()
                               frmTop.mnuConfigure.HideDropDown()
                           End Sub)
    End Sub

    Friend ReadOnly Property frmTop As frmTorreRioTop
        Get
            Return CType(AppFixture.frmMain, frmTorreRioTop)
        End Get
    End Property
End Module

<Collection("App")>
Public Class LocalizationTests

    ''' <summary>
    ''' No depth files: no scanner, and the program goes on. With frames, the scanner form's
    ''' Continuous box wakes the scanner loop (on its own thread), which connects the Kinect and
    ''' turns each frame into 640 scan vectors; they are drawn on the map as green vectors at their
    ''' own angles, the status line shows the Kinect, and the form's OK leaves the beam angles as the
    ''' loop made them.
    ''' </summary>
    <Fact>
    Public Sub ScannerLoopTurnsDepthFramesIntoScanVectors()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Dim frmScanner As classScanner = Nothing
        Try
            Assert.False(boolKinectConnected)
            Assert.Equal("No Scanner", ftnWatchDogScannerStatus())
            Assert.Contains("Speech:  Ready", AppFixture.ftnLog())

            Dim tbpPose As typeBotPose = ftnPose(60, 90, 45)
            tbpBotPose = tbpPose
            Dim sngRanges() As Single = ftnWriteDepthFrame("a", tbpPose)
            frmScanner = AppFixture.ftnOnUi(Function()
                                                 frmTop.mnuScannerConfigure.PerformClick()
                                                 ' Beside the map, where a window manager would let the user put it.
                                                 My.MyProject.Forms.classScanner.Left = frmTop.Right
                                                 My.MyProject.Forms.classScanner.chkContinuous.Focus()
                                                 Return My.MyProject.Forms.classScanner
                                             End Function)
            ' A click on the box (CheckBox has no PerformClick): it checks it and runs its Click handler.
            frmScanner.BeginInvoke(Sub() GetType(CheckBox).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frmScanner.chkContinuous, {EventArgs.Empty}))
            Assert.True(AppFixture.ftnWaitFor(Function() boolKinectConnected AndAlso ftnScanIs(sngRanges), 10))

            ' The green vectors end where the beams meet the walls.
            Dim intBeams() As Integer = {0, 160, 320, 480, 635}
            Assert.True(AppFixture.ftnWaitFor(Function() ftnGreenEnds(tbpPose, intBeams) = intBeams.Length, 10))

            AppFixture.subOnUi(Sub() frmScanner.chkContinuous.Checked = False)
            Assert.Contains("Kinect", AppFixture.ftnOnUi(Function() frmTop.StatusDriving.Text))
            AppFixture.subOnUi(Sub() frmScanner.OK_Button.PerformClick())
            Assert.Equal(sngScanFOV / 2 - sngScanFOV / 640 * 64, trvScanVectors(64).sngAngle, 3)
        Finally
            If frmScanner IsNot Nothing AndAlso Not frmScanner.IsDisposed Then AppFixture.subOnUi(Sub() frmScanner.Close())
            subRemoveKinect()
            tbpBotPose = tbpSaved
        End Try
    End Sub

    ''' <summary>The scanner form's status as the watchdog sets it, on its next tick.</summary>
    Private Shared Function ftnWatchDogScannerStatus() As String
        AppFixture.subOnUi(Sub()
                               My.MyProject.Forms.classScanner.tsslKinectStatus.Text = ""
                               frmTop.timerWatchDog.Interval = 100
                           End Sub)
        Dim strStatus As String = ""
        AppFixture.ftnWaitFor(Function()
                                  strStatus = AppFixture.ftnOnUi(Function() My.MyProject.Forms.classScanner.tsslKinectStatus.Text)
                                  Return strStatus <> ""
                              End Function, 20)
        Return strStatus
    End Function

    ''' <summary>How many of the beams have a lime pixel on the screen at their end on the map.</summary>
    Private Shared Function ftnGreenEnds(ByVal tbpPose As typeBotPose, ByVal intBeams() As Integer) As Integer
        Dim rctMap As Rectangle = AppFixture.ftnOnUi(Function() frmTop.myMap.RectangleToScreen(frmTop.myMap.ClientRectangle))
        Using bmpScreen As New Bitmap(rctMap.Width, rctMap.Height)
            Using grfScreen As Graphics = Graphics.FromImage(bmpScreen)
                grfScreen.CopyFromScreen(rctMap.Location, Point.Empty, rctMap.Size)
            End Using
            Dim tmcStart As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpPose, tmcScanVectorOffset)
            Dim intFound As Integer = 0
            For Each intBeam As Integer In intBeams
                Dim tmcEnd As typeMapCoordinate = ftnLocationFromLocation(tmcStart, tbpPose.Orientation + trvScanVectors(intBeam).sngAngle, trvScanVectors(intBeam).sngRange)
                Dim boolLime As Boolean = False
                For intX As Integer = CInt(tmcEnd.X * sngZoom) - 3 To CInt(tmcEnd.X * sngZoom) + 3
                    For intY As Integer = CInt(tmcEnd.Y * sngZoom) - 3 To CInt(tmcEnd.Y * sngZoom) + 3
                        If intX >= 0 And intY >= 0 And intX < bmpScreen.Width And intY < bmpScreen.Height Then
                            Dim colPixel As Color = bmpScreen.GetPixel(intX, intY)
                            If colPixel.R = 0 And colPixel.G = 255 And colPixel.B = 0 Then boolLime = True
                        End If
                    Next
                Next
                If boolLime Then intFound += 1
            Next
            Return intFound
        End Using
    End Function

    ''' <summary>
    ''' With the verbose log on (it sets the Kinect's debug log), a connect with no sensor leaves
    ''' the Kinect to be found later, when frames come.
    ''' </summary>
    <Fact>
    Public Sub KinectIsFoundLaterAfterAConnectWithoutOneInTheVerboseLog()
        Try
            boolDebugKinect = True
            Assert.False(AppFixture.ftnOnUi(Function() ftnKinectInitializeTop()))
            subConnectKinect(ftnWriteDepthFrame("a", ftnPose(60, 90, 45)))
        Finally
            boolDebugKinect = False
            subRemoveKinect()
        End Try
    End Sub

    ''' <summary>
    ''' The checks localization rests on: headings a quarter turn apart are not within 10 degrees
    ''' of each other, headings either side of 0 are, and locations far apart on the map have a
    ''' distance.
    ''' </summary>
    <Fact>
    Public Sub HeadingsAndDistancesCompareAcrossTheMap()
        Assert.False(ftnAnglesWithinUncertainty(0S, 90S, 10S))
        Assert.False(ftnAnglesWithinUncertainty(0.0F, 90.0F, 10.0F))
        Assert.True(ftnAnglesWithinUncertainty(355S, 5S, 10S))
        Assert.Equal(200 * Math.Sqrt(2) * sngGridSize, ftnDistanceBetweenLocations(ftnConvertToTMC(0, 0), ftnConvertToTMC(200, 200)), 2)
    End Sub

    ''' <summary>
    ''' The simulated landmark sweep counts a landmark that lies on one of its rays as recognized.
    ''' </summary>
    <Fact>
    Public Sub SimulatedLandmarkSweepRecognizesALandmarkAhead()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Dim tlmSaved() As typeLandMark = CType(tlmLandMarkArray.Clone(), typeLandMark())
        Try
            tbpBotPose = ftnPose(60, 90, 0)
            tlmLandMarkArray(5).LandMarkLocation = ftnConvertToTMC(80, 90)
            tlmLandMarkArray(5).LandMarkRecognized = 0
            subFindLmSimulated()
            Assert.True(tlmLandMarkArray(5).LandMarkRecognized > 0)
        Finally
            tlmLandMarkArray = tlmSaved
            tbpBotPose = tbpSaved
        End Try
    End Sub

    ''' <summary>
    ''' Explore's check that a spot can be reached looks a few inches around it; at the map's edge
    ''' the cells past it are taken from the edge, and a free one inside still makes it reachable.
    ''' </summary>
    <Fact>
    Public Sub ExploreReachesASpotAtTheMapEdge()
        Dim bytNavigationSaved(,) As Byte = byteNavigationMap, bytRawSaved(,) As Byte = byteSlamRawMapArray
        Try
            Dim intWidth As Integer = UBound(byteNavigationMap, 1), intHeight As Integer = UBound(byteNavigationMap, 2)
            byteNavigationMap = New Byte(intWidth, intHeight) {}
            byteSlamRawMapArray = New Byte(intWidth, intHeight) {}
            For intX As Integer = 0 To intWidth
                For intY As Integer = 0 To intHeight
                    byteSlamRawMapArray(intX, intY) = 127
                Next
            Next
            Assert.False(ftnLocationReachable(ftnConvertToTMC(intWidth, 50)))
            byteSlamRawMapArray(intWidth - CInt(sngTwoInches), 50 + CInt(sngTwoInches)) = 0
            Assert.True(ftnLocationReachable(ftnConvertToTMC(intWidth, 50)))
        Finally
            byteNavigationMap = bytNavigationSaved
            byteSlamRawMapArray = bytRawSaved
        End Try
    End Sub

    ''' <summary>
    ''' Tools > Localize matches a scan made at a known pose against the map and moves the bot
    ''' there from a nearby estimate; the map's context menu Localize with a scan that fits nowhere
    ''' reports the failure and keeps the estimate.
    ''' </summary>
    <Fact>
    Public Sub LocalizeFindsThePoseOfTheScanOrReportsFailure()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            Dim tbpPose As typeBotPose = ftnPose(60, 90, 45)
            subConnectKinect(ftnWriteDepthFrame("a", tbpPose))
            tbpBotPose = ftnPose(64, 87, 49, 8)
            AppFixture.subOnUi(Sub() frmTop.mnuLocalize.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() strStatusDriving = "Localized", 10))
            Assert.InRange(tbpBotPose.Location.X, 59, 61)
            Assert.InRange(tbpBotPose.Location.Y, 89, 91)
            Assert.InRange(tbpBotPose.Orientation, 44S, 46S)

            Dim rndRanges As New Random(6)
            IO.File.Delete(IO.Path.Combine(Microsoft.Kinect.KinectSensor.DepthFolder, "a.pgm"))
            Dim sngRanges() As Single = ftnWriteDepthFrame("b", tbpPose, Function(intBeam, sngRange) CSng(25 + rndRanges.NextDouble() * 140))
            Assert.True(AppFixture.ftnWaitFor(Function() ftnScanIs(sngRanges), 10))
            tbpBotPose = ftnPose(64, 87, 49, 8)
            AppFixture.subOnUi(Sub() frmTop.mnuLocalizeContext.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() strStatusDriving = "Localization failed", 10))
            Assert.Equal(64S, tbpBotPose.Location.X)
            Assert.Equal(87S, tbpBotPose.Location.Y)
            Assert.Equal(49S, tbpBotPose.Orientation)
        Finally
            subRemoveKinect()
            tbpBotPose = tbpSaved
            boolStop = True
            strStatusDriving = ""
        End Try
    End Sub

    ''' <summary>
    ''' A landmark set in Configure > Landmarks and seen by the RCC stand-in's camera (its object
    ''' lines, read by the local RCC client) corrects the pose: the bot 42 inches (camera range)
    ''' straight in front of the landmark, the estimate 4 inches off in X and Y.
    ''' </summary>
    <Fact>
    Public Sub VisualLandmarksCorrectThePose()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Dim tlmSaved As typeLandMark = tlmLandMarkArray(1)
        Dim prcRcc As Process = Nothing
        Try
            IO.File.WriteAllText("objects.txt", "object ""LM1"" 70 100 320 200 " & (42 * 2.54).ToString(Globalization.CultureInfo.InvariantCulture) & vbLf)
            prcRcc = Process.Start(New ProcessStartInfo("er1", "Ports=" & (intRobot_Port + 200) & " ObjectsFile=" & IO.Path.GetFullPath("objects.txt") & " ObjectInterval=100") With {.UseShellExecute = False})
            boolEnableLocalRCC = True
            Assert.True(AppFixture.ftnWaitFor(Function() classLRCCClient.Connected, 20))

            AppFixture.subOnUi(Sub()
                                   frmTop.mnuLandmarkSetup.PerformClick()
                                   My.MyProject.Forms.frmLandmarkConfiguration.mnuLandmarks.PerformClick()
                                   With My.MyProject.Forms.frmLandMarkEdit
                                       .UpDnLM.Value = 1
                                       .TextBoxName.Text = "LM1"
                                       .UpDnLocX.Value = 100
                                       .UpDnLocY.Value = 90
                                       .UpDnValidX.Value = 40
                                       .UpDnValidY.Value = 70
                                       .UpDnValidWidth.Value = 40
                                       .UpDnValidHeight.Value = 40
                                   End With
                               End Sub)
            Assert.Equal("LM1", tlmLandMarkArray(1).LandMarkName)

            boolStop = False
            tbpBotPose = ftnPose(64, 94, 0, 10)
            tbpBotPose = AppFixture.ftnOnUi(Function() ftnLocalize_Top(tbpBotPose))
            ' Each sighting places the bot at 60, 90; the sightings are averaged into the estimate.
            Assert.Contains("Pose From LM:  = 60, 90", AppFixture.ftnLog())
            Assert.InRange(tbpBotPose.Location.X, 60, 61)
            Assert.InRange(tbpBotPose.Location.Y, 90, 91)
            Assert.InRange(tbpBotPose.Orientation, 0S, 2S)
        Finally
            AppFixture.subOnUi(Sub()
                                   My.MyProject.Forms.frmLandMarkEdit.Visible = False
                                   My.MyProject.Forms.frmLandmarkConfiguration.Visible = False
                               End Sub)
            tlmLandMarkArray(1) = tlmSaved
            boolEnableLocalRCC = False
            If prcRcc IsNot Nothing AndAlso Not prcRcc.HasExited Then prcRcc.Kill()
            IO.File.Delete("objects.txt")
            tbpBotPose = tbpSaved
            boolStop = True
            strStatusDriving = ""
        End Try
    End Sub

    ''' <summary>
    ''' In simulated movement dead reckoning carries the pose along a move; during a move the drive
    ''' base reports (the ER1 interface marks the move, the background monitor asks it for its
    ''' odometry pose until it says the move is over) the monitor puts the odometry pose in place.
    ''' </summary>
    <Fact>
    Public Sub PoseFollowsAMoveByDeadReckoningAndOdometry()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            subToggleSimulatedMovement()
            Assert.True(boolSimulatedMovement)
            tbpBotPose = ftnPose(60, 90, 0, 2)
            ' As a drive starts: the stop the start left is lifted.
            boolStop = False
            Dim boolSeenMoving As Boolean = False
            Dim iarMove As IAsyncResult = frmTop.BeginInvoke(Sub() tbpBotPose = ftnBotFwdDistance(tbpBotPose, 20))
            Assert.True(AppFixture.ftnWaitFor(Function()
                                                  boolSeenMoving = boolSeenMoving Or boolBotIsMoving
                                                  Return iarMove.IsCompleted
                                              End Function, 20))
            Assert.True(boolSeenMoving)
            Assert.Equal(80S, tbpBotPose.Location.X)
            Assert.Equal(90S, tbpBotPose.Location.Y)
            subToggleSimulatedMovement()
            Assert.False(boolSimulatedMovement)

            tbpBotPose = ftnPose(70, 80, 10)
            ftnSetMoveInfo(TypeOfMove.FWD, ftnPose(60, 90, 90), ftnPose(60, 30, 90), True, sngBotLinearVelocityPlanned)
            tmiMoveInfo.boolMoveCommandInProgress = False
            Assert.True(AppFixture.ftnWaitFor(Function() Not tmiMoveInfo.boolBotIsMoving, 10))
            Assert.Equal(60S, tbpBotPose.Location.X)
            Assert.Equal(90S, tbpBotPose.Location.Y)
            Assert.Equal(90S, tbpBotPose.Orientation)
        Finally
            If boolSimulatedMovement Then subToggleSimulatedMovement()
            subEndMove(tbpSaved)
        End Try
    End Sub

    ''' <summary>
    ''' From the scans the scanner loop delivers during a forward move: course correction matches
    ''' each scan near the dead-reckoned pose and turns the move's starting heading toward the
    ''' scan's (45 degrees, the move started at 51); an obstacle 22 inches ahead stops the move.
    ''' </summary>
    <Fact>
    Public Sub ScansCorrectTheCourseAndPredictCollisions()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Try
            Dim tbpPose As typeBotPose = ftnPose(60, 90, 45)
            subConnectKinect(ftnWriteDepthFrame("a", tbpPose))
            ' A forward move under way, as the RCC move command keeps it while the bot drives.
            boolStop = False
            tbpStartingPose = ftnPose(60, 90, 51, 2)
            tbpBotPose = tbpStartingPose
            tbpTargetPoseGlobal = tbpStartingPose
            tbpTargetPoseGlobal.Location = ftnLocationFromEstimatedPose(tbpStartingPose, 0, 60)
            strTypeOfMove = "Fwd"
            timeMoveCommandSent = Now
            boolBotIsMoving = True
            Assert.True(AppFixture.ftnWaitFor(Function() tbpStartingPose.Orientation <= 47, 10))
            Assert.InRange(tbpStartingPose.Orientation, 40S, 47S)
            boolBotIsMoving = False

            IO.File.Delete(IO.Path.Combine(Microsoft.Kinect.KinectSensor.DepthFolder, "a.pgm"))
            tbpPose = ftnPose(60, 90, 90)
            Dim sngRanges() As Single = ftnWriteDepthFrame("b", tbpPose, Function(intBeam, sngRange) If(intBeam > 280 And intBeam < 360, 22, sngRange))
            Assert.True(AppFixture.ftnWaitFor(Function() ftnScanIs(sngRanges), 10))
            Dim intPredicted As Integer = ftnLogLines("/// Collision Predicted")
            tbpBotPose = tbpPose
            ' The move as the drive base's interface marks it when it starts.
            ftnSetMoveInfo(TypeOfMove.FWD, tbpPose, ftnPose(60, 30, 90), True, sngBotLinearVelocityPlanned)
            Assert.True(AppFixture.ftnWaitFor(Function() ftnLogLines("/// Collision Predicted") > intPredicted, 10))
            Assert.False(tmiMoveInfo.boolBotIsMoving)
        Finally
            subRemoveKinect()
            subEndMove(tbpSaved)
        End Try
    End Sub

    ''' <summary>
    ''' Tools > SLAM (the shipped map chosen in its file dialog) seeds the particles at the scan's
    ''' pose without capping the bot's speeds; a localization moves them to a new scan's pose and
    ''' draws the best particle's map (the map's no-go block is unknown, grey, there); Explore maps
    ''' and moves (simulated movement) until Stop SLAM ends it.
    ''' </summary>
    <Fact>
    Public Sub SlamSeedsUpdatesDrawsAndStops()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Dim sngLinearVelocity As Single = sngBotLinearVelocityPlanned
        Dim sngAngularVelocity As Single = sngBotAngularVelocity
        Dim sngLinearAcceleration As Single = sngBotLinearAcceleration
        Dim sngAngularAcceleration As Single = sngBotAngularAcceleration
        Try
            Dim tbpPose As typeBotPose = ftnPose(60, 90, 45)
            subConnectKinect(ftnWriteDepthFrame("a", tbpPose))
            tbpBotPose = ftnPose(62, 88, 47, 4)
            Dim iarSlam As IAsyncResult = frmTop.BeginInvoke(Sub() frmTop.mnuSLAM.PerformClick())
            subAnswerFileDialog(IO.Path.GetFullPath("TorreRio_Map.bmp"))
            Assert.True(AppFixture.ftnWaitFor(Function() iarSlam.IsCompleted, 60))
            Assert.True(AppFixture.ftnOnUi(Function() My.MyProject.Forms.frmSlam.Visible))
            Assert.True(boolSlam)
            For intParticle As Integer = 0 To intParticles - 1
                Assert.InRange(tbpParticlePose(intParticle).Location.X, 57, 63)
                Assert.InRange(tbpParticlePose(intParticle).Location.Y, 87, 93)
                Assert.InRange(tbpParticlePose(intParticle).Orientation, 42S, 48S)
            Next
            Assert.Equal(sngLinearVelocity, sngBotLinearVelocityPlanned)
            Assert.Equal(sngAngularVelocity, sngBotAngularVelocity)
            ' Map > Smooth shows a smoothed copy: the SLAM picture keeps the no-go block's grey.
            AppFixture.subOnUi(Sub() My.MyProject.Forms.frmSlam.mnuMapSmooth.PerformClick())
            Assert.Equal(Color.FromArgb(223, 223, 223).ToArgb, AppFixture.ftnOnUi(Function() bmpSlamMap.GetPixel(32, 112).ToArgb))
            AppFixture.subOnUi(Sub() My.MyProject.Forms.frmSlam.mnuMapRaw.PerformClick())

            IO.File.Delete(IO.Path.Combine(Microsoft.Kinect.KinectSensor.DepthFolder, "a.pgm"))
            Dim sngRanges() As Single = ftnWriteDepthFrame("b", ftnPose(63, 88, 48))
            Assert.True(AppFixture.ftnWaitFor(Function() ftnScanIs(sngRanges), 10))
            AppFixture.subOnUi(Sub() frmTop.mnuLocalize.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() Not boolLocalizationInProgress And strStatusDriving = "Localized", 20))
            Assert.InRange(tbpBotPose.Location.X, 62, 64)
            Assert.InRange(tbpBotPose.Location.Y, 87, 89)
            Assert.InRange(tbpParticlePose(intBestParticle).Orientation, 47S, 49S)
            Assert.Equal(Color.FromArgb(223, 223, 223).ToArgb, AppFixture.ftnOnUi(Function() bmpMap.GetPixel(190, 140).ToArgb))

            subToggleSimulatedMovement()
            Dim intStarts As Integer = ftnLogLines("SLAM:  Start of Map Making")
            Dim tbpBefore As typeBotPose = tbpBotPose
            frmTop.BeginInvoke(Sub() My.MyProject.Forms.frmSlam.btnExplore.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() ftnLogLines("SLAM:  Start of Map Making") > intStarts And Not ftnPosesEqual(tbpBotPose, tbpBefore), 30))
            Dim intEnds As Integer = ftnLogLines("SLAM:  Map Making Complete")
            AppFixture.subOnUi(Sub() My.MyProject.Forms.frmSlam.btnStop.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() ftnLogLines("SLAM:  Map Making Complete") > intEnds, 30))
            Assert.False(boolSlam)
            Assert.False(AppFixture.ftnOnUi(Function() My.MyProject.Forms.frmSlam.Visible))
        Finally
            If boolSimulatedMovement Then subToggleSimulatedMovement()
            boolSlam = False
            subRemoveKinect()
            subEndMove(tbpSaved)
            sngBotLinearVelocityPlanned = sngLinearVelocity
            sngBotAngularVelocity = sngAngularVelocity
            sngBotLinearAcceleration = sngLinearAcceleration
            sngBotAngularAcceleration = sngAngularAcceleration
            intBestParticle = 0
            AppFixture.subOnUi(Sub()
                                   subRecalculateVariables()
                                   frmTop.subOpenMap("TorreRio_Map.bmp")
                               End Sub)
            strStatusDriving = ""
        End Try
    End Sub

    ''' <summary>
    ''' Answers the modal file dialog that is opening with strFile and its Open button. Mono's dialog
    ''' makes thumbnails on a thread of its own; it is answered once they are done.
    ''' </summary>
    Private Shared Sub subAnswerFileDialog(ByVal strFile As String)
        Dim frmDialog As Form = Nothing
        Assert.True(AppFixture.ftnWaitFor(Function()
                                              frmDialog = AppFixture.ftnOnUi(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(frmOpen) frmOpen.GetType().Name = "DialogForm"))
                                              Return frmDialog IsNot Nothing
                                          End Function, 20))
        Threading.Thread.Sleep(2000)
        frmDialog.BeginInvoke(Sub()
                                  Dim ctlAll As New List(Of Control)
                                  Dim subAdd As Action(Of Control) = Nothing
                                  subAdd = Sub(ctlParent)
                                               For Each ctlChild As Control In ctlParent.Controls
                                                   ctlAll.Add(ctlChild)
                                                   subAdd(ctlChild)
                                               Next
                                           End Sub
                                  subAdd(frmDialog)
                                  ' The file name box is the plain combo box that holds no filter.
                                  ctlAll.OfType(Of ComboBox).First(Function(cboBox) cboBox.GetType() Is GetType(ComboBox) AndAlso Not cboBox.Text.Contains("(*")).Text = strFile
                                  ctlAll.OfType(Of Button).First(Function(btnButton) btnButton.Text.Replace("&", "") = "Open").PerformClick()
                              End Sub)
    End Sub

    ''' <summary>
    ''' Guard mode (Configure > Options) compares each scan with the one before: something 60 inches
    ''' away across many beams in every other frame is movement, and after the first ten seconds
    ''' the bot says so.
    ''' </summary>
    <Fact>
    Public Sub GuardModeDetectsMovementBetweenScans()
        Try
            Dim tbpPose As typeBotPose = ftnPose(60, 90, 90)
            subConnectKinect(ftnWriteDepthFrame("a", tbpPose))
            ftnWriteDepthFrame("b", tbpPose, Function(intBeam, sngRange) If(intBeam > 300 And intBeam < 360, 60, sngRange))
            Dim intDetected As Integer = ftnLogLines("Movement Detected At Beam 30")
            Dim intSpoken As Integer = ftnLogLines("Speech: ")
            AppFixture.subOnUi(Sub() frmTop.mnuGuardMode.PerformClick())
            Assert.True(boolGuardMode)
            Assert.True(AppFixture.ftnWaitFor(Function() ftnLogLines("Movement Detected At Beam 30") > intDetected, 10))
            Assert.Equal(intSpoken, ftnLogLines("Speech: "))
            Assert.True(AppFixture.ftnWaitFor(Function() ftnLogLines("Speech: ") > intSpoken, 15))
            Assert.Matches("Speech: .*(What was that|I saw something move|Who goes there|Something moved)", AppFixture.ftnLog())
        Finally
            If boolGuardMode Then AppFixture.subOnUi(Sub() frmTop.mnuGuardMode.PerformClick())
            subRemoveKinect()
        End Try
    End Sub
End Class
