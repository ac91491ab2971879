''' <summary>
''' The arm window (Tools > Arm, frmArm) on the Dynamixel servo stand-in: a register table per
''' servo id, where a goal position written becomes the present position.
''' </summary>
<Collection("App")>
Public Class ArmTests

    Private Shared ReadOnly Property frmTop As frmTorreRioTop
        Get
            Return CType(AppFixture.frmMain, frmTorreRioTop)
        End Get
    End Property

    ' The arm window is the default instance of the program's thread.
    Private Shared Function ftnArm() As frmArm
        Return AppFixture.ftnOnUi(Function() My.MyProject.Forms.frmArm)
    End Function

    ' Servo registers, read on the program's thread so no read falls between its write and result.
    Private Shared Function ftnRegister(intId As Integer, intAddress As Integer) As Integer
        Return AppFixture.ftnOnUi(Function() UnSafeNativeMethods.dxl_read_word(intId, intAddress))
    End Function

    ' Tools > Arm, as the user opens (and closes) the window.
    Private Shared Sub subClickArmMenu()
        AppFixture.subOnUi(Sub() frmTop.mnuArmControl.PerformClick())
    End Sub

    Private Shared Sub subOpenArm()
        If Not frmArm.boolEnableArm Then subClickArmMenu()
        Assert.True(ftnArm().Visible)
    End Sub

    Private Shared Sub subCloseArm()
        UnSafeNativeMethods.DxlGripperObjectPosition = -1
        If frmArm.boolEnableArm Then subClickArmMenu()
        boolStop = True
        boolSettingsChanged = False
    End Sub

    <Fact>
    Public Sub ArmWindowOpensConnectsFindsClosedAngleAndCloses()
        Try
            subClickArmMenu()
            Dim frm As frmArm = ftnArm()
            Assert.True(frmArm.boolEnableArm)
            Assert.True(frmArm.boolArmConnected)
            ' The servos are initialised: torque on, speed 50, compliance margins 2, no reply delay.
            For intId As Integer = 1 To 7
                Assert.Equal(1, ftnRegister(intId, frmArm.constTorqueEnable) And 255)
                Assert.Equal(50, ftnRegister(intId, 32))
                Assert.Equal(2, ftnRegister(intId, 26) And 255)
                Assert.Equal(0, ftnRegister(intId, 5) And 255)
            Next
            ' Closing on nothing, the gripper stops at the 145 degrees it was sent to: that is the
            ' closed angle, and the open angle is 75 below it.
            Assert.InRange(frm.sngGripperClosedAngle, 144.5F, 145.5F)
            Assert.Equal(frm.sngGripperClosedAngle - 75, frm.sngGripperOpenAngle)
            ' The update timer shows the status and the servo table.
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() frm.tsslArmStatus.Text) = "Operating", 5))
            Assert.Contains("Gripper", AppFixture.ftnOnUi(Function() frm.rtbDynaParam.Text))
            ' The watchdog's overload check lets go of a joint that has pushed for over 8 seconds:
            ' here the gripper closed on an object.
            boolStop = False
            AppFixture.subOnUi(Sub() frm.subOpenGripper())
            UnSafeNativeMethods.DxlGripperObjectPosition = 900
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnCloseGripper()))
            Assert.NotEqual(0, ftnRegister(7, 40))
            frmArm.timeJointMove(7) = Now.AddSeconds(-9)
            Assert.True(AppFixture.ftnWaitFor(Function() ftnRegister(7, 40) = 0, 5))
            Assert.Equal(900, ftnRegister(7, 30))
            ' The update timer lowers the torque limit once no joint has moved for 90 seconds.
            For Each intJoint As Integer In {2, 4, 6, 7}
                frmArm.timeJointMove(intJoint) = Now.AddSeconds(-91)
            Next
            Assert.True(AppFixture.ftnWaitFor(Function() ftnRegister(4, frmArm.constTorqueLimit) = 1, 5))
        Finally
            subCloseArm()
        End Try
        Assert.False(frmArm.boolArmConnected)
        ' Closing takes the torque off every servo.
        Assert.Equal(0, AppFixture.ftnOnUi(Function() UnSafeNativeMethods.dxl_read_byte(3, frmArm.constTorqueEnable)))
    End Sub

    <Fact>
    Public Sub HomeStopResetAndMoreDetails()
        Try
            subOpenArm()
            Dim frm As frmArm = ftnArm()
            AppFixture.subOnUi(Sub() frm.butHome.PerformClick())
            Dim taaAngles As frmArm.typeArmAngles = AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True))
            Assert.InRange(taaAngles.sngShoulder, 111, 113)
            Assert.InRange(taaAngles.sngElbow, -1, 1)
            Assert.InRange(taaAngles.sngGripperOpening, frm.sngGripperOpenAngle - 1, frm.sngGripperOpenAngle + 1)

            ' More Details shows the selected servo's registers in a message box.
            AppFixture.subOnUi(Sub() frm.updnServo.Value = 3)
            frm.BeginInvoke(New Action(Sub() frm.butMoreDetails.PerformClick()))
            Dim frmBox As Form = Nothing
            Assert.True(AppFixture.ftnWaitFor(Function()
                                                  frmBox = AppFixture.ftnOnUi(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "MessageBoxForm"))
                                                  Return frmBox IsNot Nothing
                                              End Function, 10))
            Dim strDetails As String = CStr(frmBox.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmBox))
            frmBox.Invoke(New Action(Sub() frmBox.Close()))
            Assert.Contains("DYNAMIXEL # 3", strDetails)
            Assert.Contains("Present Position = " & ftnRegister(3, 36), strDetails)

            ' Stop holds every servo where it stands (goal = present) and refuses moves until cleared:
            ' a gripper pressing on an object stops pushing, and Home is not carried out.
            UnSafeNativeMethods.DxlGripperObjectPosition = 900
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnCloseGripper()))
            Assert.NotEqual(0, ftnRegister(7, 40))
            AppFixture.subOnUi(Sub() frm.butStop.PerformClick())
            Assert.Equal(900, ftnRegister(7, 30))
            Assert.Equal(0, ftnRegister(7, 40))
            AppFixture.subOnUi(Sub() frm.subHome(True))
            Assert.Equal(900, ftnRegister(7, 36))
            ' Reset does the same with the arm connected.
            boolStop = False
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnCloseGripper()))
            AppFixture.subOnUi(Sub() frm.butReset.PerformClick())
            Assert.Equal(900, ftnRegister(7, 30))
            Assert.True(boolStop)
        Finally
            subCloseArm()
        End Try
    End Sub

    ' A mouse button pressed over a point of the arm picture, as the user clicks it.
    Private Shared Sub subClickArmPicture(frm As frmArm, btnButton As MouseButtons, intX As Integer, intY As Integer)
        AppFixture.subOnUi(Sub()
                               Cursor.Position = frm.pbxArm.PointToScreen(New Point(intX, intY))
                               GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.pbxArm, {New MouseEventArgs(btnButton, 1, intX, intY, 0)})
                           End Sub)
    End Sub

    <Fact>
    Public Sub ClicksAndWheelMoveTheArm()
        Try
            subOpenArm()
            Dim frm As frmArm = ftnArm()
            AppFixture.subOnUi(Sub() frm.butHome.PerformClick())
            Dim sizPicture As Size = AppFixture.ftnOnUi(Function() frm.pbxArm.Size)
            ' A click out of the arm's reach moves no servo.
            Dim intGoals() As Integer = Enumerable.Range(2, 6).Select(Function(intId) ftnRegister(intId, 30)).ToArray
            subClickArmPicture(frm, MouseButtons.Left, sizPicture.Width - 5, sizPicture.Height \ 2)
            Assert.Equal(intGoals, Enumerable.Range(2, 6).Select(Function(intId) ftnRegister(intId, 30)).ToArray)
            ' The picture shows the arm's side view at half scale, the shoulder base a quarter of the
            ' way across and half way down: this pixel is 250 mm ahead of it and 46 mm above.
            subClickArmPicture(frm, MouseButtons.Left, sizPicture.Width \ 4 + 125, sizPicture.Height \ 2 - 23)
            Dim tpcTarget As frmArm.typePointCoordinate = AppFixture.ftnOnUi(Function() frm.ftnConvertToTPC(0, frm.intShoulderBaseY_mm + 250, frm.intShoulderBaseZ_mm + 46))
            Dim taaAngles As frmArm.typeArmAngles = AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True))
            Dim tjcRead As frmArm.typeJointCoordinate = AppFixture.ftnOnUi(Function() frm.ftnForwardKinematicsCoordinates(taaAngles))
            Assert.InRange(AppFixture.ftnOnUi(Function() frm.ftnDistanceBetweenPoints_mm(tjcRead.tpcGripperEnd, tpcTarget)), 0, 6)
            Assert.Equal(tjcRead.tpcGripperEnd, frmArm.tjcJointCoordinates.tpcGripperEnd)
            ' A point too far from the shoulder, or too near it for the upper arm and forearm to fold
            ' to, is refused and the arm stays where it is.
            For Each tpcOut As frmArm.typePointCoordinate In {frm.ftnConvertToTPC(0, frm.intShoulderBaseY_mm + 400, frm.intShoulderBaseZ_mm), frm.ftnConvertToTPC(0, frm.intShoulderBaseY_mm + 10, frm.intShoulderBaseZ_mm + 5)}
                Assert.False(AppFixture.ftnOnUi(Function() frm.ftnPlaceGripperAtPoint(tpcOut, 9)))
                Assert.Equal(taaAngles, AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True)))
            Next

            ' A right click selects the next joint (shoulder, then elbow); each wheel notch turns the
            ' selected joint 6 degrees.
            frmArm.intArmSegmentSelect = 1
            subClickArmPicture(frm, MouseButtons.Right, 10, 10)
            Assert.Equal(2, frmArm.intArmSegmentSelect)
            AppFixture.subOnUi(Sub() GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120)}))
            Dim taaJogged As frmArm.typeArmAngles = AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True))
            Assert.InRange(taaJogged.sngShoulder - taaAngles.sngShoulder, 5.5, 6.5)
            subClickArmPicture(frm, MouseButtons.Right, 10, 10)
            Assert.Equal(3, frmArm.intArmSegmentSelect)
            AppFixture.subOnUi(Sub() GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {New MouseEventArgs(MouseButtons.None, 0, 10, 10, -120)}))
            Assert.InRange(AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True)).sngElbow - taaJogged.sngElbow, -6.5, -5.5)
            ' A middle click lays the upper arm and forearm level.
            subClickArmPicture(frm, MouseButtons.Middle, 10, 10)
            taaAngles = AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True))
            Assert.InRange(taaAngles.sngShoulder, -0.5, 0.5)
            Assert.InRange(taaAngles.sngElbow, -0.5, 0.5)
            ' Called from another thread, the arm moves on the window's thread and the caller is told so.
            Assert.True(frm.ftnPlaceGripperAtPoint(tpcTarget, 9))
            Assert.True(frm.ftnAimCameraAtPoint(tpcTarget, 9999))
        Finally
            frmArm.intArmSegmentSelect = 2
            subCloseArm()
        End Try
    End Sub

    ' A value typed into one of the window's boxes: the box has the focus, as when the user types.
    Private Shared Sub subType(frm As frmArm, ctlBox As Control, objValue As Object)
        AppFixture.subOnUi(Sub()
                               frm.Activate()
                               ctlBox.Focus()
                               If TypeOf ctlBox Is NumericUpDown Then CType(ctlBox, NumericUpDown).Value = CDec(objValue) Else ctlBox.Text = CStr(objValue)
                           End Sub)
    End Sub

    <Fact>
    Public Sub ObjectAndCalibrationEditorsChangeWhatTheArmComputes()
        Dim intCameraY As Integer = 0, intCameraZ As Integer = 0, intBaseY As Integer = 0, sngSpring As Single = 0
        Try
            subOpenArm()
            Dim frm As frmArm = ftnArm()
            intCameraY = frm.intCameraY_mm : intCameraZ = frm.intCameraZ_mm : intBaseY = frm.intShoulderBaseY_mm : sngSpring = frm.sngArmShoulderSpringFactor
            AppFixture.subOnUi(Sub() frm.UpDnObject.Value = 3)
            boolSettingsChanged = False
            subType(frm, frm.textboxName, "mug")
            subType(frm, frm.updnX, 80)
            subType(frm, frm.updnY, 95)
            subType(frm, frm.updnHeight, 120)
            subType(frm, frm.updnGripOffsetY, 0)
            Assert.True(boolSettingsChanged)
            Assert.Equal("mug", frmArm.taoObjectArray(3).strName)
            ' The object is 20 map units ahead of the bot at 60, 90 (1 unit = 1 inch), 120 mm up.
            Dim tbpBot As typeBotPose = tbpBotPose
            tbpBot.Location = ftnConvertToTMC(60, 95)
            Dim tpcObject As frmArm.typePointCoordinate = AppFixture.ftnOnUi(Function() frm.ftnConvertLocationToPointCoordinate(tbpBot, frmArm.taoObjectArray(3).tmcLocation, frmArm.taoObjectArray(3).intObjectHeight))
            Assert.Equal(CInt(20 * 25.4 * sngGridSize), tpcObject.Y)
            Assert.Equal(120, tpcObject.Z)
            ' A grip point 60 mm further out puts an object just in reach out of reach.
            tpcObject = frm.ftnConvertToTPC(0, frm.intShoulderBaseY_mm + 360, frm.intShoulderBaseZ_mm)
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnObjectWithinReach(tpcObject, 3)))
            subType(frm, frm.updnGripOffsetY, 60)
            Assert.False(AppFixture.ftnOnUi(Function() frm.ftnObjectWithinReach(tpcObject, 3)))

            ' Calibration: the camera sits Y mm along the forearm from the wrist and Z mm across it;
            ' the whole arm moves with the shoulder base; a spring factor adds to the shoulder angle
            ' sent to the servos.
            Dim taaLevel As New frmArm.typeArmAngles
            Dim tjcBefore As frmArm.typeJointCoordinate = AppFixture.ftnOnUi(Function() frm.ftnForwardKinematicsCoordinates(taaLevel))
            subType(frm, frm.upDnCameraY, intCameraY + 40)
            subType(frm, frm.UpDnCameraZ, intCameraZ + 30)
            subType(frm, frm.updnShoulderBaseY, intBaseY + 10)
            Dim tjcAfter As frmArm.typeJointCoordinate = AppFixture.ftnOnUi(Function() frm.ftnForwardKinematicsCoordinates(taaLevel))
            Assert.Equal(tjcBefore.tpcCamera.Y + 40 + 10, tjcAfter.tpcCamera.Y)
            Assert.Equal(tjcBefore.tpcCamera.Z + 30, tjcAfter.tpcCamera.Z)
            Assert.Equal(tjcBefore.tpcGripperEnd.Y + 10, tjcAfter.tpcGripperEnd.Y)
            Dim taaArm As New frmArm.typeArmAngles With {.sngShoulder = 60, .sngElbow = 0}
            Dim sngShoulderSent As Single = AppFixture.ftnOnUi(Function() frm.ftnArmAnglesCompensatedForDeflection(taaArm)).sngShoulder
            subType(frm, frm.updnShoulderSpringFactor, sngSpring + 50)
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnArmAnglesCompensatedForDeflection(taaArm)).sngShoulder < sngShoulderSent - 1)

            ' The object's location follows a click on the map once its X box was clicked.
            AppFixture.subOnUi(Sub()
                                   frm.Activate()
                                   frm.updnX.Focus()
                                   GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.updnX, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                               End Sub)
            Dim tmcClicked As typeMapCoordinate = AppFixture.ftnOnUi(Function()
                                                                        frmTop.Activate()
                                                                        Cursor.Position = frmTop.myMap.PointToScreen(New Point(frmTop.myMap.Width \ 4, frmTop.myMap.Height \ 3))
                                                                        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frmTop.myMap, {New MouseEventArgs(MouseButtons.Left, 1, frmTop.myMap.Width \ 4, frmTop.myMap.Height \ 3, 0)})
                                                                        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frmTop.myMap, {New MouseEventArgs(MouseButtons.Left, 1, frmTop.myMap.Width \ 4, frmTop.myMap.Height \ 3, 0)})
                                                                        Return CType(GetType(frmTorreRioTop).GetMethod("ftnMouseToMapPosition", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frmTop, Nothing), typeMapCoordinate)
                                                                    End Function)
            Assert.Equal(tmcClicked.X, frmArm.taoObjectArray(3).tmcLocation.X)
            Assert.Equal(tmcClicked.Y, frmArm.taoObjectArray(3).tmcLocation.Y)
        Finally
            Dim frm As frmArm = ftnArm()
            frm.intCameraY_mm = intCameraY : frm.intCameraZ_mm = intCameraZ : frm.intShoulderBaseY_mm = intBaseY : frm.sngArmShoulderSpringFactor = sngSpring
            frmArm.taoObjectArray(3) = New frmArm.typeArmObject
            subCloseArm()
        End Try
    End Sub

    Private Shared Function ftnArmAngles(frm As frmArm) As frmArm.typeArmAngles
        Return AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True))
    End Function

    <Fact>
    Public Sub OtherPartsCommandTheArmThroughItsFlags()
        Try
            subOpenArm()
            Dim frm As frmArm = ftnArm()
            subClickArmPicture(frm, MouseButtons.Middle, 10, 10)
            ' The update timer picks each request up and runs it.
            frmArm.boolCloseGripperAPI = True
            Assert.True(AppFixture.ftnWaitFor(Function() Math.Abs(ftnArmAngles(frm).sngGripperOpening - frm.sngGripperClosedAngle) < 1, 10))
            frmArm.boolOpenGripperAPI = True
            Assert.True(AppFixture.ftnWaitFor(Function() Math.Abs(ftnArmAngles(frm).sngGripperOpening - frm.sngGripperOpenAngle) < 1, 10))

            ' Face tracking: a face seen 200 pixels above the middle of a 640 x 480 frame (42 degree
            ' field of view) is 13.1 degrees up: the shoulder rises half of that, the forearm all.
            Dim fldFaces As FieldInfo = GetType(frmArm).Assembly.GetType("TorreRio.modFaceRecognition").GetField("tfrFacesRecognized", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim tfrFaces() As typeFaceClassifier = CType(fldFaces.GetValue(Nothing), typeFaceClassifier())
            tfrFaces(0) = New typeFaceClassifier With {.X = 320, .Y = 40, .intSize = 100, .strFaceName = "Ana"}
            Dim boolVideo As Boolean = boolEnableVideo, boolFaces As Boolean = boolEnableFaceRecognition
            boolEnableVideo = True : boolEnableFaceRecognition = True
            Try
                AppFixture.subOnUi(Sub() subLookAtMe())
            Finally
                boolEnableVideo = boolVideo : boolEnableFaceRecognition = boolFaces
                tfrFaces(0) = New typeFaceClassifier
            End Try
            Dim sngUp As Single = 200 * sngCameraFOV / ticCameraResolution.X
            Assert.True(AppFixture.ftnWaitFor(Function() Not frmArm.boolMoveToNewAnglesAPI, 10))
            Dim taaAngles As frmArm.typeArmAngles = ftnArmAngles(frm)
            Assert.InRange(taaAngles.sngShoulder, sngUp / 2 - 0.5, sngUp / 2 + 0.5)
            Assert.InRange(taaAngles.sngElbow, sngUp - 0.5, sngUp + 0.5)

            frmArm.boolHomeArmAPI = True
            Assert.True(AppFixture.ftnWaitFor(Function() Math.Abs(ftnArmAngles(frm).sngShoulder - 112) < 1, 10))
            ' The main window closes the arm at its exit the same way.
            frmArm.boolArmClose = True
            Assert.True(AppFixture.ftnWaitFor(Function() Not frmArm.boolArmConnected, 10))
            Assert.False(frmArm.boolEnableArm)
            ' The tick that closed the window leaves its timers off.
            Assert.False(AppFixture.ftnOnUi(Function() frm.timerArmUpdate.Enabled))
        Finally
            frmArm.boolArmClose = False
            subCloseArm()
        End Try
    End Sub

    Private Shared Sub subSetSimulatedMovement(boolOn As Boolean)
        If boolSimulatedMovement <> boolOn Then AppFixture.subOnUi(Sub() frmTop.mnuSimulatedMovement.PerformClick())
    End Sub

    <Fact>
    Public Sub PickUpDrivesToTheObjectLocatesItAndReachesForIt()
        Dim tbpStart As typeBotPose = tbpBotPose
        ' The pick-up starts the RCC (er1), and closes it when done.
        Dim boolRcc As Boolean = boolEnableRcc
        Try
            subOpenArm()
            Dim frm As frmArm = ftnArm()
            ' A cup 30 inches ahead of the bot, on a 300 mm table; it is reached from 18 inches.
            frmArm.taoObjectArray(1) = New frmArm.typeArmObject With {.strName = "cup", .tmcLocation = ftnConvertToTMC(90, 90), .intObjectHeight = 300}
            AppFixture.subOnUi(Sub() frm.UpDnObject.Value = 1)
            subSetSimulatedMovement(True)
            Dim intLogStart As Integer = AppFixture.ftnLog().Length
            AppFixture.subOnUi(Sub() frm.butPickUp.PerformClick())
            Dim strLog As String = AppFixture.ftnLog().Substring(intLogStart)
            ' The bot drove to 18 inches from the cup, facing it, then closer until the cup was in
            ' the arm's reach.
            Assert.Contains("Drive to pre pick up location cup at  = 72, 90", strLog)
            Assert.Equal(0S, tbpBotPose.Orientation)
            Assert.Equal(90S, tbpBotPose.Location.Y)
            Assert.InRange(tbpBotPose.Location.X, 73S, 80S)
            ' The cup was located where it stands, and the gripper was put around it.
            Dim mtcGrasp As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strLog, "ftnGraspObject :  tpcObject\(x,y,z\) (-?\d+), (-?\d+), (-?\d+)")
            Assert.True(mtcGrasp.Success)
            Assert.Equal(0, CInt(mtcGrasp.Groups(1).Value))
            Assert.InRange(CInt(mtcGrasp.Groups(2).Value) - (90 - tbpBotPose.Location.X) * 25.4 * sngGridSize, -15, 15)
            Assert.Equal(300, CInt(mtcGrasp.Groups(3).Value))
            Assert.Contains("ftnPlaceGripperAtPoint : (x,y,z) = 0, " & mtcGrasp.Groups(2).Value & ", 300", strLog)
            ' With simulated movement no servo is moved, so the gripper holds nothing: the pick-up
            ' fails, the arm goes home and the RCC it started is closed.
            Assert.Contains("FAILED - Could not grip object", strLog)
            Assert.Contains("ftnDriveToAndGetObject:  Failed", strLog)
            Assert.False(frmArm.boolGetObjectBusy)
            Assert.InRange(frmArm.taaArmAngles.sngShoulder, 111, 113)
        Finally
            subSetSimulatedMovement(False)
            tbpBotPose = tbpStart
            boolEnableRcc = boolRcc
            frmArm.taoObjectArray(1) = New frmArm.typeArmObject
            subCloseArm()
        End Try
    End Sub

    <Fact>
    Public Sub GraspHoldsWhatTheGripperClosesOnAndFailsOnNothing()
        Try
            subOpenArm()
            Dim frm As frmArm = ftnArm()
            boolStop = False
            ' An object 378 mm ahead and 300 mm up, in reach, turned 30 degrees.
            frmArm.taoObjectArray(2) = New frmArm.typeArmObject With {.strName = "box", .intObjectHeight = 300, .intRotation = 30}
            Dim tpcObject As frmArm.typePointCoordinate = frm.ftnConvertToTPC(0, 378, 300)
            ' As the pick-up does, the arm goes home with the gripper open first.
            AppFixture.subOnUi(Sub() frm.subHome(True))
            UnSafeNativeMethods.DxlGripperObjectPosition = 900
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnGraspObject(tpcObject, 2)))
            Assert.Equal(900, ftnRegister(7, 36))
            Assert.Equal(CInt(frm.ftnDegreeToPosition(30)), ftnRegister(6, 36))
            Dim tjcHeld As frmArm.typeJointCoordinate = AppFixture.ftnOnUi(Function() frm.ftnForwardKinematicsCoordinates(frm.ftnGetArmAngles(True)))
            Assert.InRange(frm.ftnDistanceBetweenPoints_mm(tjcHeld.tpcGripperEnd, tpcObject), 0, 6)
            ' Lifted 75 mm, the object is still held.
            AppFixture.subOnUi(Sub() frm.subLiftUp(75))
            tjcHeld = AppFixture.ftnOnUi(Function() frm.ftnForwardKinematicsCoordinates(frm.ftnGetArmAngles(True)))
            Assert.InRange(tjcHeld.tpcGripperEnd.Z, 370, 380)
            Assert.True(AppFixture.ftnOnUi(Function() frm.ftnCloseGripper()))

            ' Nothing there: the gripper closes all the way, the grasp fails, the arm goes home
            ' and says so.
            UnSafeNativeMethods.DxlGripperObjectPosition = -1
            AppFixture.subOnUi(Sub() frm.subOpenGripper())
            Dim intLogStart As Integer = AppFixture.ftnLog().Length
            Assert.False(AppFixture.ftnOnUi(Function() frm.ftnGraspObject(tpcObject, 2)))
            Assert.Contains("Speech:  fail", AppFixture.ftnLog().Substring(intLogStart))
            Assert.InRange(AppFixture.ftnOnUi(Function() frm.ftnGetArmAngles(True)).sngShoulder, 111, 113)
        Finally
            frmArm.taoObjectArray(2) = New frmArm.typeArmObject
            subCloseArm()
        End Try
    End Sub

    <Fact>
    Public Sub FridgeErrandAndDeliveryRunAsTheyAreAsked()
        Dim tbpStart As typeBotPose = tbpBotPose, tmcDockWas As typeMapCoordinate = tmcDock, boolRcc As Boolean = boolEnableRcc, boolDockedWas As Boolean = boolDocked, boolDockWas As Boolean = boolDock
        Try
            subOpenArm()
            ' The fridge (object 5) and a cup (object 1); the dock near by.
            frmArm.taoObjectArray(5) = New frmArm.typeArmObject With {.strName = "fridge", .tmcLocation = ftnConvertToTMC(90, 60), .intObjectHeight = 500, .intOrientation = 90}
            frmArm.taoObjectArray(1) = New frmArm.typeArmObject With {.strName = "cup", .tmcLocation = ftnConvertToTMC(90, 90), .intObjectHeight = 300}
            tmcDock = ftnConvertToTMC(75, 85)
            subSetSimulatedMovement(True)
            ' Asked as the API asks (Shift + Pick Up runs the same errand): the update timer starts
            ' each on its own thread, which hands it to the window's thread.
            Dim intLogStart As Integer = AppFixture.ftnLog().Length
            frmArm.intXAPI = 1
            frmArm.boolGetAPI = True
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnLog().Substring(intLogStart).Contains("Docking Completed"), 120))
            ' The fridge is driven to and pulled open (twice); with simulated movement the gripper
            ' holds nothing, so the errand backs off and docks.
            Dim strLog As String = AppFixture.ftnLog().Substring(intLogStart)
            Assert.Contains("Drive to pre pick up location fridge at  = 90, 78", strLog)
            Assert.Contains("subDeliverFromFridge:  ftnDriveToAndPullObject failed", strLog)
            Assert.Equal(tmcDock, tbpBotPose.Location)
            ' Delivery: the cup is fetched, and with nothing held the errand ends at the dock.
            intLogStart = AppFixture.ftnLog().Length
            frmArm.boolGet2API = True
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnLog().Substring(intLogStart).Contains("Docking Completed"), 120))
            strLog = AppFixture.ftnLog().Substring(intLogStart)
            Assert.Contains("Drive to pre pick up location cup at  = 72, 90", strLog)
            Assert.Contains("ftnDeliverObject:  ftnDeliverObject3  = False", strLog)
            Assert.Equal(tmcDock, tbpBotPose.Location)
        Finally
            subSetSimulatedMovement(False)
            tbpBotPose = tbpStart : tmcDock = tmcDockWas : boolEnableRcc = boolRcc : boolDocked = boolDockedWas : boolDock = boolDockWas
            frmArm.taoObjectArray(1) = New frmArm.typeArmObject
            frmArm.taoObjectArray(5) = New frmArm.typeArmObject
            subCloseArm()
        End Try
    End Sub
End Class
