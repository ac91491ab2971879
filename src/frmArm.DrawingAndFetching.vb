' Handles the numeric inputs for the camera and shoulder geometry and the spring factors, draws a
' side view of the arm onto pbxArm, and runs the sequence that drives the robot to a numbered
' object and then grips or pulls it. The value-change handlers only copy control values into
' shared fields; the drawing and fetch routines read those fields and the shared joint
' coordinates, poses and object table. Routines that touch controls re-enter themselves on the UI
' thread through Invoke before doing any work. A fetch first checks boolGetObjectBusy, boolStop
' and boolShutDown, then starts a scanner and Rcc. It then drives to a point in front of the
' object with ftnDriveToObject, locates and grips or pulls, and clears the busy flag at the end.
Namespace TorreRio
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

#Region " Declarations "

#Region " --------------------------------------------------------------  PUBLIC  " 

#End Region

#End Region

#Region " --------------------------------------------------------------  EVENTS   "

    Private Sub upDnCameraY_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDnCameraY.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle

            ' boolLocationFocused is cleared on every value change, even one made from code. The
            ' value is copied and boolSettingsChanged is raised only while the control has focus,
            ' so values loaded into the control from code are not marked as user changes.
            boolLocationFocused = False
            If upDnCameraY.Focused Then
                boolSettingsChanged = True
                intCameraY_mm = upDnCameraY.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In upDnCameraY_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub UpDnCameraZ_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpDnCameraZ.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle

            ' Same pattern as the Y handler: the location-focus flag is always cleared, and the
            ' field and dirty flag change only for a user edit.
            boolLocationFocused = False
            If UpDnCameraZ.Focused Then
                boolSettingsChanged = True
                intCameraZ_mm = UpDnCameraZ.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In UpDnCameraZ_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub upDnCameraTilt_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDnCameraTilt.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle
            'http://www.wikipedia.org/wiki/Technical_standard_order
            '1° = 60’ = 3600″
            boolLocationFocused = False
            ' The field and boolSettingsChanged are set only when the user is editing this
            ' control.
            If upDnCameraTilt.Focused Then
                boolSettingsChanged = True
                intCameraTiltAngle = upDnCameraTilt.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In upDnCameraTilt_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnShoulderBaseY_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnShoulderBaseY.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle

            ' The shoulder base values feed the drawing offsets in subDrawArmVector and
            ' subDrawSmallCircleArm through tjcJointCoordinates.tpcShoulderBase, but this handler
            ' only stores the value and marks settings as changed.
            boolLocationFocused = False
            If updnShoulderBaseY.Focused Then
                boolSettingsChanged = True
                intShoulderBaseY_mm = updnShoulderBaseY.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnShoulderBaseY_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnShoulderBaseZ_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnShoulderBaseZ.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle

            boolLocationFocused = False
            If updnShoulderBaseZ.Focused Then
                boolSettingsChanged = True
                intShoulderBaseZ_mm = updnShoulderBaseZ.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnShoulderBaseZ_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This handler is wired to updnShoulderSpringFactor through Handles, even though its name
    ''' leaves out "Shoulder".
    ''' </summary>
    Private Sub updnSpringFactor_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnShoulderSpringFactor.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle

            boolLocationFocused = False
            If updnShoulderSpringFactor.Focused Then
                boolSettingsChanged = True
                sngArmShoulderSpringFactor = updnShoulderSpringFactor.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnSpringFactor_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnElbowSpringFactor_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnElbowSpringFactor.ValueChanged
        Try ' Checks to see if used has typed a new postion in that wants the arm to move to that angle

            boolLocationFocused = False
            ' Same focus rule as the other handlers: a value set from code does not overwrite
            ' sngArmElbowSpringFactor or mark settings as changed.
            If updnElbowSpringFactor.Focused Then
                boolSettingsChanged = True
                sngArmElbowSpringFactor = updnElbowSpringFactor.Value
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnElbowSpringFactor_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
#End Region

#Region " --------------------------------------------------------------  SUBROUTINES   "

    ''' <summary>
    ''' Clears the picture box and redraws every segment from the current tjcJointCoordinates. The
    ''' segment numbers passed to subDrawArmVector decide which segment is drawn green, namely the
    ''' one equal to intArmSegmentSelect. Drawing goes straight onto a CreateGraphics surface rather
    ''' than through Paint, so any repaint of pbxArm wipes the picture until the next call.
    ''' </summary>
    Public Sub subDrawArm()
        Try
            If Me.InvokeRequired Then
                Dim d As New DelegateDrawArm(AddressOf subDrawArm)
                Me.Invoke(d, New Object() {New Object})
            Else
                Using g As Graphics = pbxArm.CreateGraphics
                    g.Clear(Color.LightGray)
                End Using
                ' Start and end are both the shoulder, so this draws a zero-length line; its real
                ' effect is the joint circle that subDrawArmVector draws at the end point.
                subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcShoulder, 2)  ' Draw Sholder Base to Shoulder
                subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2)  ' Draw Sholder to Elbow
                subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotateB4Offset, 3)  ' Draw Elbow to Wrist Rotate Before offset
                subDrawArmVector(tjcJointCoordinates.tpcWristRotateB4Offset, tjcJointCoordinates.tpcWrist, 4)  ' Draw Wrist Rotate before offset to Wrist ( Before tilt)

                ' Draw the gripper(hand) fingers

                ' Left hand finger
                Dim tpcFinger As typePointCoordinate
                ' Each finger base sits half the gripper width from the wrist, at right angles to
                ' the elbow angle (+90 here, −90 for the other finger). With a width of 55, each
                ' base is 27.5 from the wrist, so the two bases are 55 apart.
                tpcFinger = ftnPointFromPoint(tjcJointCoordinates.tpcWrist, ftnGripperDegreesToWidth(taaArmAngles.sngGripperOpening) / 2, taaArmAngles.sngElbow + 90, 0)
                subDrawArmVector(tjcJointCoordinates.tpcWrist, tpcFinger, 6)

                ' Now extend the finger length
                Dim tpcTestPoint As typePointCoordinate = ftnPointFromPoint(tpcFinger, 140, taaArmAngles.sngElbow, 0)
                ' The finger is then extended 140 along the elbow angle itself, parallel to the
                ' forearm direction used above.
                subDrawArmVector(tpcFinger, tpcTestPoint, 6)

                'Right hand finger
                tpcFinger = ftnPointFromPoint(tjcJointCoordinates.tpcWrist, ftnGripperDegreesToWidth(taaArmAngles.sngGripperOpening) / 2, taaArmAngles.sngElbow - 90, 0)
                subDrawArmVector(tjcJointCoordinates.tpcWrist, tpcFinger, 6)

                ' Now extend the finger length

                tpcTestPoint = ftnPointFromPoint(tpcFinger, 140, taaArmAngles.sngElbow, 0)
                subDrawArmVector(tpcFinger, tpcTestPoint, 6)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subDrawArm :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Draws one 8-pixel line between two arm-space points, first putting a blue joint circle at
    ''' the end point. The circle routine takes the end point unconverted because it does its own
    ''' conversion. Crimson for boolError wins over green for the selected segment; every other
    ''' segment is black.
    ''' </summary>
    Public Sub subDrawArmVector(tpcStartCoordinate As typePointCoordinate, tpcEndCoordinate As typePointCoordinate, intArmSegment As Integer, Optional ByVal boolError As Boolean = False)
        Try ' Draws the arm
            If Me.InvokeRequired Then
                Dim d As New DelegateDrawArmVector(AddressOf subDrawArmVector)
                Me.Invoke(d, New Object() {tpcStartCoordinate, tpcEndCoordinate, intArmSegment, boolError})
            Else
                subDrawSmallCircleArm(tpcEndCoordinate, True)
                ' Conversion to screen space: half scale, with the shoulder base placed at a
                ' quarter of the width and half the height, and Z flipped because screen Y grows
                ' downward. For example, with a 400×300 box, a base at Y=100, Z=50 and a point at
                ' Y=300, Z=150, the screen X is 100+100=200 and the screen Z is 300−(150+50)=100.
                tpcStartCoordinate.X = pbxArm.Width * 0.25 + (tpcStartCoordinate.X - tjcJointCoordinates.tpcShoulderBase.X) / 2
                tpcStartCoordinate.Y = pbxArm.Width * 0.25 + (tpcStartCoordinate.Y - tjcJointCoordinates.tpcShoulderBase.Y) / 2
                tpcStartCoordinate.Z = pbxArm.Height * 0.5 + (tpcStartCoordinate.Z - tjcJointCoordinates.tpcShoulderBase.Z) / 2
                tpcStartCoordinate.Z = pbxArm.Height - tpcStartCoordinate.Z 'Height is flipped

                tpcEndCoordinate.X = pbxArm.Width * 0.25 + (tpcEndCoordinate.X - tjcJointCoordinates.tpcShoulderBase.X) / 2
                tpcEndCoordinate.Y = pbxArm.Width * 0.25 + (tpcEndCoordinate.Y - tjcJointCoordinates.tpcShoulderBase.Y) / 2
                tpcEndCoordinate.Z = pbxArm.Height * 0.5 + (tpcEndCoordinate.Z - tjcJointCoordinates.tpcShoulderBase.Z) / 2
                tpcEndCoordinate.Z = pbxArm.Height - tpcEndCoordinate.Z 'Height is flipped

                Using g As Graphics = pbxArm.CreateGraphics
                If boolError Then
                    Using pen2 As Pen = New Pen(Brushes.Crimson)
                    pen2.Width = 8
                    ' Only Y and Z are passed to DrawLine, so the view is the Y–Z plane seen from
                    ' the side; X plays no part in the picture.
                    g.DrawLine(pen2, tpcStartCoordinate.Y, tpcStartCoordinate.Z, tpcEndCoordinate.Y, tpcEndCoordinate.Z)
                    End Using

                ElseIf intArmSegment = intArmSegmentSelect Then
                    Using pen2 As Pen = New Pen(Brushes.Green)
                    pen2.Width = 8
                    g.DrawLine(pen2, tpcStartCoordinate.Y, tpcStartCoordinate.Z, tpcEndCoordinate.Y, tpcEndCoordinate.Z)
                    End Using
                Else
                    Using pen2 As Pen = New Pen(Brushes.Black)
                    pen2.Width = 8
                    g.DrawLine(pen2, tpcStartCoordinate.Y, tpcStartCoordinate.Z, tpcEndCoordinate.Y, tpcEndCoordinate.Z)
                    End Using
                End If

                ' Flush pushes the pending GDI+ drawing out before the Graphics object is
                ' disposed.
                g.Flush()
                End Using
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDrawArmVector :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a filled 24-pixel circle centred on the point: blue when boolBlue is set, otherwise
    ''' green. It uses the same half-scale, flipped mapping as subDrawArmVector, so circles line up
    ''' with the segment ends.
    ''' </summary>
    Public Sub subDrawSmallCircleArm(tpcCoordinate As typePointCoordinate, boolBlue As Boolean)
        Try

            If Me.InvokeRequired Then
                Dim d As New DelegateDrawSmallCircle(AddressOf subDrawSmallCircleArm)
                Me.Invoke(d, New Object() {tpcCoordinate, boolBlue})
            Else

                tpcCoordinate.X = pbxArm.Width * 0.25 + (tpcCoordinate.X - tjcJointCoordinates.tpcShoulderBase.X) / 2
                tpcCoordinate.Y = pbxArm.Width * 0.25 + (tpcCoordinate.Y - tjcJointCoordinates.tpcShoulderBase.Y) / 2
                tpcCoordinate.Z = pbxArm.Height * 0.5 + (tpcCoordinate.Z - tjcJointCoordinates.tpcShoulderBase.Z) / 2
                tpcCoordinate.Z = pbxArm.Height - tpcCoordinate.Z ' Height is flipped

                ' The circle is skipped when the converted Y and Z both equal the raw Y and Z of
                ' tpcShoulderBase.
                If Not (tpcCoordinate.Y = tjcJointCoordinates.tpcShoulderBase.Y And tpcCoordinate.Z = tjcJointCoordinates.tpcShoulderBase.Z) Then ' Can not have both ON the "up and over..
                    Using g As Graphics = pbxArm.CreateGraphics
                    If boolBlue Then
                        ' The offset of 12 is half the 24-pixel size, so the circle is centred on
                        ' the point rather than hanging from its top-left corner.
                        g.DrawArc(Pens.Blue, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, 24, 24, 0, 360)
                        g.FillEllipse(Brushes.Blue, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, 24, 24)
                    Else
                        g.DrawArc(Pens.Green, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, 24, 24, 0, 360)
                        g.FillEllipse(Brushes.Green, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, 24, 24)
                    End If
                    g.Flush()
                    End Using
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDrawSmallCircleArm :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a gripper servo angle linearly to an opening width from 0 to 55: the closed angle gives
    ''' 0 and the open angle gives 55. For example, with closed at 200 and open at 100, an angle of
    ''' 150 gives 50·55/100 = 27.5. Results outside the range are clamped, and an exception returns
    ''' the default 0.
    ''' </summary>
    Public Function ftnGripperDegreesToWidth(ByRef sngDegrees As Single) As Single
        Try
            ftnGripperDegreesToWidth = (sngGripperClosedAngle - sngDegrees) * 55 / (sngGripperClosedAngle - sngGripperOpenAngle)
            ftnGripperDegreesToWidth = Math.Min(Math.Max(ftnGripperDegreesToWidth, 0), 55)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnGripperDegreesToWidth :  " & ex.ToString)
        End Try
    End Function
    Public Function ftnDriveToAndGetObject(intObjectNumber As Integer) As Boolean
        ' This START line is written before the thread check, so a call from a worker thread logs
        ' START twice: once there and once on the UI thread after Invoke.
        frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  START ")
        Try
            ftnDriveToAndGetObject = False
            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  INVOKE ")
                Dim d As New DelegateGetObject(AddressOf ftnDriveToAndGetObject)
                ftnDriveToAndGetObject = CBool(Me.Invoke(d, New Object() {intObjectNumber}))
            Else
                ' boolGetObjectBusy stops a second fetch from starting while one is running, and
                ' boolStop and boolShutDown stop a new one during a halt. A refused call returns
                ' False and logs the flags.
                If Not boolGetObjectBusy And Not boolStop And Not boolShutDown Then
                    boolGetObjectBusy = True
                    ' A torque limit of 300 is set for the drive phase; ftnLocateAndPickUp raises
                    ' it to 1023 before the arm works.
                    subSetTorqueLimit(300)
                    If ftnStartScannerAndRcc() Then
                        ' Setting UpDnObject throws if the number is outside the control's range;
                        ' the Catch below then clears the busy flag and the result stays False.
                        UpDnObject.Value = intObjectNumber
                        Me.Refresh() ' Forces a View Update to update the sensor object location

                        ftnDriveToAndGetObject = ftnDriveToObject(intObjectNumber)

                    End If
                    ' If the scanner or Rcc fails to start, the result is still False from above,
                    ' so that case is also logged as a drive failure.
                    If ftnDriveToAndGetObject Then
                        ftnDriveToAndGetObject = ftnLocateAndPickUp(intObjectNumber)
                    Else
                        frmDebug.subWriteLogs(" ftnDriveToAndGetObject2:  DriveTo Failed ")

                    End If

                    ' Rcc is closed and the busy flag cleared whether or not the drive and pick-up
                    ' succeeded.
                    frmTorreRioTop.subCloseRcc()
                    boolGetObjectBusy = False
                    If ftnDriveToAndGetObject Then
                        frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Complete ")
                    Else
                        frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Failed ")
                    End If
                Else
                    frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Failed = " & boolGetObjectBusy & ", boolStop = " & boolStop)
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnDriveToAndGetObject :  " & ex.ToString)
            ' Clearing the flag here keeps one exception from blocking every later fetch.
            boolGetObjectBusy = False
        End Try
    End Function

    ''' <summary>
    ''' Same guard and start-up as ftnDriveToAndGetObject, but the arm is homed before the scanner
    ''' starts and the arm step pulls instead of lifting.
    ''' </summary>
    Public Function ftnDriveToAndPullObject(intObjectNumber As Integer) As Boolean
        Try
            ftnDriveToAndPullObject = False
            If Me.InvokeRequired Then
                Dim d As New DelegateDriveToAndPullObject(AddressOf ftnDriveToAndPullObject)
                ftnDriveToAndPullObject = CBool(Me.Invoke(d, New Object() {intObjectNumber}))
            Else
                If Not boolGetObjectBusy And Not boolStop And Not boolShutDown Then
                    boolGetObjectBusy = True
                    subSetTorqueLimit(300)

                    subHome(True)


                    If ftnStartScannerAndRcc() Then
                        UpDnObject.Value = intObjectNumber
                        Me.Refresh() ' Forces a View Update to update the sensor object location
                        ftnDriveToAndPullObject = ftnDriveToObject(intObjectNumber)

                    End If
                    If ftnDriveToAndPullObject Then
                        ftnDriveToAndPullObject = ftnLocateAndPull(intObjectNumber)
                    End If
                    ' After any failure, including a failed scanner start, the drive and pull are
                    ' tried exactly once more. The retry calls ftnDriveToObject directly without
                    ' restarting the scanner.
                    If Not ftnDriveToAndPullObject Then ' Try once more
                        ftnDriveToAndPullObject = ftnDriveToObject(intObjectNumber)
                        If ftnDriveToAndPullObject Then
                            ftnDriveToAndPullObject = ftnLocateAndPull(intObjectNumber)
                        End If
                    End If
                    If ftnDriveToAndPullObject Then
                        frmDebug.subWriteLogs(" ftnDriveToAndPullObject:  Complete")
                    End If
                    boolGetObjectBusy = False
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnDriveToAndPullObject :  " & ex.ToString)
            boolGetObjectBusy = False
            ' Return False sets the result explicitly, so a value assigned before the exception is
            ' not kept.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drives to a point in front of the object from the current tbpBotPose and stores that point
    ''' in the shared tmcDestination. It returns False without moving when stopped or shutting down.
    ''' </summary>
    Public Function ftnDriveToObject(intObjectNumber As Integer) As Boolean
        Try
            ftnDriveToObject = False
            If Not boolStop And Not boolShutDown Then
                Dim tbpObject As typeBotPose
                tbpObject.Location = taoObjectArray(intObjectNumber).tmcLocation
                ' The object's orientation is turned by 180 so the pose faces back toward the
                ' object. ftnLocationFromEstimatedPose then derives the destination from that pose
                ' with the arguments 0 and 18.
                tbpObject.Orientation = ftnConvertTo360(taoObjectArray(intObjectNumber).intOrientation + 180)
                tmcDestination = ftnLocationFromEstimatedPose(tbpObject, 0, 18)

                'Drive part way to the object
                frmDebug.subWriteCoordinate(ftnElapsedTimeS() & "================ Drive to pre pick up location " & taoObjectArray(intObjectNumber).strName & " at ", tmcDestination)
                ftnDriveToObject = ftnDriveToDestinationTop(tbpBotPose, tmcDestination)
                ' After a successful drive, the bot pose is adjusted toward the destination with
                ' the object's own orientation, not the turned one.
                If ftnDriveToObject Then tbpBotPose = ftnAdjustPose(tbpBotPose, ftnConvertToPose(tmcDestination, taoObjectArray(intObjectNumber).intOrientation))
                ' A second adjustment follows only when the pose is still more than 2 from the
                ' destination after the first.
                If ftnDriveToObject And ftnDistanceBetweenLocations(tbpBotPose.Location, tmcDestination) > 2 Then
                    tbpBotPose = ftnAdjustPose(tbpBotPose, ftnConvertToPose(tmcDestination, taoObjectArray(intObjectNumber).intOrientation))
                End If
                If ftnDriveToObject Then
                    frmDebug.subWriteLogs(" ftnDriveToObject:  Complete")
                Else
                    frmDebug.subWriteLogs(" ftnDriveToObject:  Failed")
                End If
            End If
        Catch ex As Exception
            ftnDriveToObject = False
            frmDebug.subWriteLogs(" EXCEPTION In subDriveToObject :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Makes sure a scanner is connected, then enables and starts Rcc. When no URG or Kinect is
    ''' connected and Hero is not selected, the Kinect is tried first and the URG only if the Kinect
    ''' did not connect.
    ''' </summary>
    Public Function ftnStartScannerAndRcc() As Boolean
        ftnStartScannerAndRcc = False
        Try
            If Not (boolURGConnected Or boolKinectConnected) And Not boolHeroSelected Then ' start Kinect scanner if not already
                ftnKinectInitializeTop()
                If Not boolKinectConnected Then ftnURGInitializeTop()
            End If

            ' With no scanner, failure is reported only when movement is not simulated and Hero is
            ' not selected. boolStop is then set, and the guards in this file's fetch routines
            ' check it.
            If Not (boolURGConnected Or boolKinectConnected) And Not boolSimulatedMovement And Not boolHeroSelected Then
                boolStop = True
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "================ ftnStartScannerAndRcc FAILED - no Scanner is connected ")
                subSpeak("play phrase 'ERROR. No scanner is connected'")
            Else
                If Not boolStop And Not boolShutDown Then
                    boolEnableRcc = True
                    ' The result is whatever ftnStartRcc returns; boolEnableRcc is set just before
                    ' it.
                    ftnStartScannerAndRcc = ftnStartRcc()
                End If
            End If
        Catch ex As Exception
            ftnStartScannerAndRcc = False
            frmDebug.subWriteLogs(" EXCEPTION In subDriveToObject :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Turns the object's stored location and height into an arm-space point relative to the
    ''' current bot pose, moves the bot to the pick-up point, and then tries the grip. On success
    ''' the arm homes with False; on failure it homes with True; either way the result is announced
    ''' by speech.
    ''' </summary>
    Function ftnLocateAndPickUp(intObjectNumber As Integer) As Boolean
        ftnLocateAndPickUp = False
        Try
            If Not boolStop And Not boolShutDown Then
                Dim tpcCoordinate As typePointCoordinate = ftnConvertLocationToPointCoordinate(tbpBotPose, taoObjectArray(intObjectNumber).tmcLocation, taoObjectArray(intObjectNumber).intObjectHeight)
                ' Full torque of 1023 is set for the arm work that follows the 300 limit used
                ' while driving.
                subSetTorqueLimit(1023)
                subHome(True)
                Dim boolOpen As Boolean

                ' boolOpen is passed to both calls and starts as False when declared.
                tpcCoordinate = ftnMoveBotToPickUpPoint(tpcCoordinate, intObjectNumber, boolOpen)
                ftnLocateAndPickUp = ftnPickUpObject(tpcCoordinate, intObjectNumber, boolOpen)
                If ftnLocateAndPickUp Then
                    subHome(False)
                    subSpeak("play phrase tada")
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Pick up complete ")


                Else
                    ' The failure log appends the word read by dxl_read_word for ID 7 at
                    ' constPresentPosition.
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  ===============================   FAILED - Could not grip object " & UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
                    subHome(True)
                    subSpeak("play phrase fail")
                End If

            End If
        Catch ex As Exception
            ftnLocateAndPickUp = False
            frmDebug.subWriteLogs(" EXCEPTION In ftnLocateAndPickUp :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Like ftnLocateAndPickUp, but it marshals itself to the UI thread and ends with a pull
    ''' instead of a lift. The arm homes with True on both success and failure.
    ''' </summary>
    Function ftnLocateAndPull(intObjectNumber As Integer) As Boolean
        ftnLocateAndPull = False
        Try
            If Me.InvokeRequired Then
                Dim d As New DelegatePullObject(AddressOf ftnLocateAndPull)
                ftnLocateAndPull = CBool(Me.Invoke(d, New Object() {intObjectNumber}))

            Else
                If Not boolStop And Not boolShutDown Then
                    Dim tpcCoordinate As typePointCoordinate = ftnConvertLocationToPointCoordinate(tbpBotPose, taoObjectArray(intObjectNumber).tmcLocation, taoObjectArray(intObjectNumber).intObjectHeight)
                    subSetTorqueLimit(1023)
                    subHome(True)
                    Dim boolOpen As Boolean
                    tpcCoordinate = ftnMoveBotToPickUpPoint(tpcCoordinate, intObjectNumber, boolOpen)
                    ' This three-argument call resolves to another overload of ftnLocateAndPull,
                    ' not to this one-argument function, so it does not recurse.
                    ftnLocateAndPull = ftnLocateAndPull(tpcCoordinate, intObjectNumber, boolOpen)
                    If ftnLocateAndPull Then
                        subHome(True)
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Pull complete")

                    Else
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  ===============================   FAILED - Could not grip object ")
                        subHome(True)
                        subSpeak("play phrase fail")
                    End If
                End If
            End If
        Catch ex As Exception
            ftnLocateAndPull = False
            frmDebug.subWriteLogs(" EXCEPTION In ftnLocateAndPull :  " & ex.ToString)
        End Try
    End Function


#End Region

End Class
End Namespace
