' Moves a robot arm's servos and uses its camera to find where an object really is. A joint move
' goes through subMoveArmToNewAngles: it bends the requested shoulder and elbow angles to offset
' spring deflection, takes exclusive servo access through subGetArmAccess, sends the commands, and
' waits for the servos to stop. It then repeats with corrections taken from the angles read back.
' Visual location refreshes the shared pose (taaArmAngles, tjcJointCoordinates), averages
' recognition reports in ftnFindObjectVisually, and turns pixel offsets and range into a point
' measured from the camera. ftnArmAnglesCompensatedForDeflection stores sngShoulderDeflection and
' sngElbowDeflection, and ftnArmAnglesCorrectedForDeflection reads them back, so a correction
' reflects the last compensated pose.
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices


Namespace TorreRio
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

#Region "Initialization - close and dispose methods"
    ''' <summary>
    ''' Raises the gripper end by sngDistance_mm along Z from its position in the shared
    ''' tjcJointCoordinates, so that pose must be current; a negative distance lowers it. The
    ''' parameter itself is not changed.
    ''' </summary>
    Public Sub subLiftUp(ByRef sngDistance_mm As Single)
        Dim tpcGripperEnd As typePointCoordinate
        Try
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " subLiftUp:  " & sngDistance_mm)
            tpcGripperEnd = tjcJointCoordinates.tpcGripperEnd
            With tpcGripperEnd
                .Z += sngDistance_mm
                ftnPlaceGripperAtPoint(tpcGripperEnd, 9)
            End With

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subLiftUp :  " & ex.ToString)
        End Try
    End Sub 'subLiftUp
    ''' <summary>
    ''' Reads the live angles and swings the elbow and shoulder up, with caps. For example, elbow 60
    ''' becomes Min(110, 90) = 90 and shoulder 20 becomes 45. Passing 0 iterations makes
    ''' subMoveArmToNewAngles send one command with no correction pass.
    ''' </summary>
    Public Sub subMoveGripperOutOfWay()
        Dim taaNewArmAngles As typeArmAngles
        Try
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " subMoveGripperOutOfWay:  ======================== Move gripper out of the way ")
            taaNewArmAngles = ftnGetArmAngles(True)
            With taaNewArmAngles
                .sngElbow = Math.Min(.sngElbow + 50, 90)
                .sngShoulder = Math.Min(.sngShoulder + 25, 115)
                subMoveArmToNewAngles(taaNewArmAngles, 0)
            End With
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subMoveGripperOutOfWay :  " & ex.ToString)
        End Try
    End Sub 'subMoveGripperOutOfWay
    ''' <summary>
    ''' Returns tpcObject unchanged unless the recognition link is connected and the named object is
    ''' recognized. With boolPerformSanityCheck set, a fix is also rejected when it lies 150 mm or
    ''' more from the expected point. boolLocated is an output and is cleared first.
    ''' </summary>
    Public Function ftnVisuallyLocateObjectCoordinate(ByRef tbpEstimatedPose As typeBotPose, ByVal tpcObject As typePointCoordinate, _
            ByVal intObjectNumber As Integer, ByRef boolLocated As Boolean, ByRef boolPerformSanityCheck As Boolean) As typePointCoordinate
        Try
            ftnVisuallyLocateObjectCoordinate = tpcObject
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Visually locate object  ")
            boolLocated = False
            If booRccConnected Then
                Dim typImageRecognized As typeImageRecognized
                Dim boolSanityCheckNeeded As Boolean
                Dim sngObjectDistanceFromLine As Single
                Dim sngObjectAnlgeYX As Single
                Dim sngObjectAnlgeYZ As Single

                ' Pauses 500 ms and then refreshes the shared angles and joint coordinates. The
                ' camera position (tpcCamera) used below and in the simulated range comes from
                ' tjcJointCoordinates, so it has to reflect the pose the picture is taken from.
                Call subWait_ms(500)
                taaArmAngles = ftnGetArmAngles(True)
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)

                typImageRecognized = ftnFindObjectVisually(tbpEstimatedPose, tpcObject, intObjectNumber)
                ' Cleared once the search returns, whether or not the object was found.
                boolLocalizationInProgress = False
                If InStr(typImageRecognized.Name, taoObjectArray(intObjectNumber).strName) Then 'Successful Visual recognition
                    boolLocated = True
                    ' The vertical pixel offset from image centre is scaled by FOV / horizontal
                    ' resolution, so the same degrees-per-pixel applies on both axes. Adding the
                    ' elbow angle and subtracting the camera tilt gives the absolute pitch.
                    ' Example: 640x480, FOV 60, pixelY 140 gives (240-140)/640*60 = 9.375°; with
                    ' elbow 30 and tilt 10 the result is 29.375°.
                    sngObjectAnlgeYZ = (ticCameraResolution.Y / 2 - typImageRecognized.intPixelY) / ticCameraResolution.X * sngCameraFOV _
                        + taaArmAngles.sngElbow - intCameraTiltAngle 'Compute angle up to target object = offset from center horiz line
                    sngObjectAnlgeYX = ftnPixelX_ToDegrees(typImageRecognized.intPixelX) 'Compute angle right to target object = offset from center vert line
                    ' The recognizer reports range in inches, so it is multiplied by 25.4 to get
                    ' mm before the point is projected from the camera along the two angles.
                    ftnVisuallyLocateObjectCoordinate = ftnPointFromPoint(tjcJointCoordinates.tpcCamera, typImageRecognized.sngRange * 25.4, sngObjectAnlgeYZ, sngObjectAnlgeYX)
                End If
                ' True when the visual fix is within 150 mm of the expected point.
                boolSanityCheckNeeded = (ftnDistanceBetweenPoints_mm(ftnVisuallyLocateObjectCoordinate, tpcObject) < 150)
                ' The fix is accepted when the object was seen and either no sanity check was
                ' asked for or the fix passed the 150 mm test.
                If (boolLocated And Not boolPerformSanityCheck) Or (boolLocated And boolSanityCheckNeeded) Then
                    If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & typImageRecognized.Name & " visually located at (xyz)  " & ftnVisuallyLocateObjectCoordinate.X & ", " & ftnVisuallyLocateObjectCoordinate.Y & ", " & ftnVisuallyLocateObjectCoordinate.Z)
                Else
                    If boolLocated Then
                        If boolDebugArm Then
                            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & typImageRecognized.Name & "  localization rejected (xyz)  " & ftnVisuallyLocateObjectCoordinate.X & ", " & ftnVisuallyLocateObjectCoordinate.Y & ", " & ftnVisuallyLocateObjectCoordinate.Z)
                            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & typImageRecognized.Name & "  expected at (xyz)  " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
                            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= sngCameraToObjectAngleYZ, sngCameraToObjectAngleYX " & sngObjectAnlgeYZ & ", " & sngObjectAnlgeYX)
                        End If
                        ' The rejected fix is replaced by the expected point; boolLocated is left
                        ' True here, and only the returned point reverts.
                        ftnVisuallyLocateObjectCoordinate = tpcObject
                    Else
                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " =========================================  " & typImageRecognized.Name & " not seen ")
                        ftnVisuallyLocateObjectCoordinate = tpcObject
                    End If
                End If
                ' Written whenever the link is connected, regardless of boolDebugArm.
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & typImageRecognized.Name & " located at (xyz)  " & ftnVisuallyLocateObjectCoordinate.X & ", " & ftnVisuallyLocateObjectCoordinate.Y & ", " & ftnVisuallyLocateObjectCoordinate.Z)
            End If
        Catch ex As Exception
            ' The return value was set to tpcObject before any work, so a failure early on yields
            ' the expected point.
            frmDebug.subWriteLogs(" EXCEPTION In ftnVisuallyLocateObjectCoordinate :  " & ex.ToString)
        End Try
    End Function 'ftnVisuallyLocateObjectCoordinate
    ''' <summary>
    ''' Polls recognition results until enough agreeing matches arrive and returns their averaged
    ''' pixel position, range and feature count. The result stays empty with zero values when
    ''' neither simulation nor a live connection applies.
    ''' </summary>
    Private Function ftnFindObjectVisually(ByRef tbpEstimatedPose As typeBotPose, ByVal tpcObject As typePointCoordinate, _
            ByVal intObjectNumber As Integer) As typeImageRecognized
        ftnFindObjectVisually.Name = ""
        ftnFindObjectVisually.intPixelX = 0
        ftnFindObjectVisually.intPixelY = 0
        ftnFindObjectVisually.sngRange = 0
        Dim strObjectRecognized As String 'Name and attributes of recognized object in string format
        Try
            strObjectRecognized = ""
            strStatusDriving = " Searching for Object  ..."
            ' Simulation reports the object at image center, so both pixel angles are zero, with
            ' the range from the camera to the expected point, in inches as the caller reads it.
            If boolSimulatedMovement Then
                ftnFindObjectVisually.Name = taoObjectArray(intObjectNumber).strName
                ' The range is converted from mm to inches because the caller multiplies it by
                ' 25.4 again.
                ftnFindObjectVisually.sngRange = ftnDistanceBetweenPoints_mm(tjcJointCoordinates.tpcCamera, tpcObject) / 25.4
                ftnFindObjectVisually.intPixelX = ticCameraResolution.X / 2
                ftnFindObjectVisually.intPixelY = ticCameraResolution.Y / 2
                ftnFindObjectVisually.sngYRotation = 0
            ElseIf boolEnableRcc And booRccConnected Then
                ' Recognition is started before polling and ended after the loop exits.
                Call subStartImageRecognition()
                Dim intFoundCount As Integer
                Dim timeTimeOut As DateTime
                ' sngLocalizationTime is in seconds and bounds the whole polling loop.
                timeTimeOut = Now.AddSeconds(sngLocalizationTime)
                Dim typetagImageRecognized As typeImageRecognized
                typetagImageRecognized.Name = ""
                Do
                    strObjectRecognized = ftnGetNextObject()
                    If boolDebugArm And strObjectRecognized <> "" Then frmDebug.subWriteLogs(" ftnFindObjectVisually : strObjectRecognized = " & strObjectRecognized)
                    strStatusDriving = " Recognized Object : " & strObjectRecognized
                    ' Only a report containing the object's name is decoded. Other reports leave
                    ' typetagImageRecognized holding the previous decode, but the repeated name
                    ' test below keeps them out of the averaging.
                    If InStr(strObjectRecognized, taoObjectArray(intObjectNumber).strName) Then 'Successful Visual recognition
                        If boolDebugLocalize2D Or boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " =========================================" & " Object found  " & strObjectRecognized)
                        strStatusDriving = " Object Found = " & ftnFindObjectVisually.Name
                        typetagImageRecognized = ftnDecodeRecognitionString(strObjectRecognized, False)
                    End If
                    Call subWait_ms(25)
                    ' This block is entered on timeout, on a match, or on stop or shutdown; the
                    ' exit test further down decides whether to leave the loop.
                    If Now > timeTimeOut Or InStr(strObjectRecognized, taoObjectArray(intObjectNumber).strName) <> 0 _
                            Or boolStop Or boolShutDown Then 'Successful Visual recognition
                        If InStr(strObjectRecognized, taoObjectArray(intObjectNumber).strName) Then 'Successful Visual recognition
                            intFoundCount += 1
                            ' A later match that lands more than 10 px away in X or Y from the
                            ' running average is treated as a competing detection rather than
                            ' averaged in. It wins only with over 20% more matched features, or
                            ' with more features while lying closer to the horizontal centre.
                            ' Example: average 100 features, newcomer 125 > 120 wins; newcomer 115
                            ' wins only if nearer the centre. A win restarts the average at count
                            ' 1; a loss is dropped but still counted.
                            If intFoundCount > 1 And _
                                    (Math.Abs(typetagImageRecognized.intPixelX - ftnFindObjectVisually.intPixelX) > 10 Or Math.Abs(typetagImageRecognized.intPixelY - ftnFindObjectVisually.intPixelY) > 10) Then
                                If typetagImageRecognized.intFeaturesMatched > ftnFindObjectVisually.intFeaturesMatched * 1.2 Or _
                                        (Math.Abs(typetagImageRecognized.intPixelX - ticCameraResolution.X / 2) < Math.Abs(ftnFindObjectVisually.intPixelX - ticCameraResolution.X / 2) _
                                         And typetagImageRecognized.intFeaturesMatched > ftnFindObjectVisually.intFeaturesMatched) Then
                                    ftnFindObjectVisually = typetagImageRecognized
                                    intFoundCount = 1
                                End If
                            Else
                                ' Running mean: new = (old*(n-1) + sample)/n, so the first match
                                ' (n=1) simply takes the sample. Example: n=3, average x 300,
                                ' sample 312 gives (600+312)/3 = 304. Integer fields receive the
                                ' rounded result.
                                ftnFindObjectVisually.intPixelX = ((ftnFindObjectVisually.intPixelX * (intFoundCount - 1)) + typetagImageRecognized.intPixelX) / intFoundCount
                                ftnFindObjectVisually.intPixelY = ((ftnFindObjectVisually.intPixelY * (intFoundCount - 1)) + typetagImageRecognized.intPixelY) / intFoundCount
                                ftnFindObjectVisually.sngRange = ((ftnFindObjectVisually.sngRange * (intFoundCount - 1)) + typetagImageRecognized.sngRange) / intFoundCount
                                ftnFindObjectVisually.intFeaturesMatched = ((ftnFindObjectVisually.intFeaturesMatched * (intFoundCount - 1)) + typetagImageRecognized.intFeaturesMatched) / intFoundCount
                                ftnFindObjectVisually.Name = typetagImageRecognized.Name
                            End If
                            If boolDebugLocalize2D Or boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " =========================================" & " Object Average x, y, range  " & ftnFindObjectVisually.intPixelX & ", " & ftnFindObjectVisually.intPixelY & ", " & ftnFindObjectVisually.sngRange)
                        End If
                        ' Stops after the fifth counted match, on timeout, or on stop or shutdown.
                        ' Because a replacement resets the count to 1, a competing detection
                        ' extends the search.
                        If Now > timeTimeOut Or intFoundCount > 4 Or boolStop Or boolShutDown Then
                            Exit Do
                        End If
                    End If
                Loop
                Call subEndImageRecognition()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnFindObjectVisually :  " & ex.ToString)
        End Try
    End Function 'ftnFindObjectVisually
    ''' <summary>
    ''' Maps a pixel column linearly to degrees from the image centre. Example: 640 wide, FOV 60,
    ''' pixel 480 gives (480-320)/640*60 = 15°; pixel 0 gives -30°, half the field of view.
    ''' </summary>
    Public Function ftnPixelX_ToDegrees(ByRef intPixelX As Integer) As Single
        Try
            ftnPixelX_ToDegrees = (intPixelX - ticCameraResolution.X / 2) / ticCameraResolution.X * sngCameraFOV
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnPixelX_ToDegrees :  " & ex.ToString)
            ftnPixelX_ToDegrees = 0
        End Try
    End Function 'ftnPixelX_ToDegrees
#End Region
#Region "Arm Movement"
    ''' <summary>
    ''' Two-flag lock around the servo library. boolGetArmAccessBusy guards the acquisition itself
    ''' for up to 10 s, and boolArmInterfaceBusy marks the holder for up to 15 s. On either timeout
    ''' the method beeps, logs, and takes access anyway. The holder must call subReleaseArmAccess.
    ''' In simulation both flags are cleared and nothing is waited on.
    ''' </summary>
    Public Sub subGetArmAccess(ByRef strCalling As String)
        ' The Dynamixel Library functions are not thread save.  This subroutine is used to make sure the library is accessed by only one process at a time
        Dim timeTimer As DateTime
        Try
            If boolSimulatedMovement Then
                boolGetArmAccessBusy = False
                boolArmInterfaceBusy = False
                Exit Sub
            End If
            timeTimer = Now.AddMilliseconds(10000)
            Do While boolGetArmAccessBusy And Now < timeTimer
                subWait_ms(25)
            Loop
            If Now >= timeTimer Then
                subSpeak("play phrase Beep")
                frmDebug.subWriteLogs(Now & " @@@@@@@@@@@@  subGetArmAccess: ERROR boolGetArmAccessBusy timaout")
            End If
            boolGetArmAccessBusy = True 'busySemaphore
            timeTimer = Now.AddMilliseconds(15000)
            Do While boolArmInterfaceBusy And Now < timeTimer
                subWait_ms(25)
            Loop
            If Now >= timeTimer Then
                subSpeak("play phrase Beep")
                frmDebug.subWriteLogs(Now & " @@@@@@@@@@@@  subGetArmAccess: ERROR boolArmInterfaceBusy timeout " & strCalling & " / " & strPreviousCalling)
                ' Records the timer states and the moving status of servos 7, 3, 4 and 6, together
                ' with the caller that still held access.
                frmDebug.subWriteLogs(Now & " @@@@@@@@@@@@  subGetArmAccess:  " & timerArmUpdate.Enabled & " / " & timerArmWatchDog.Enabled & " / " & UnSafeNativeMethods.dxl_read_word(7, constMoving) & " / " & UnSafeNativeMethods.dxl_read_word(3, constMoving) & " / " & UnSafeNativeMethods.dxl_read_word(4, constMoving) & " / " & UnSafeNativeMethods.dxl_read_word(6, constMoving))
            End If
            boolArmInterfaceBusy = True 'busySemaphore
            ' Kept so that a later timeout can name the caller that still held access.
            strPreviousCalling = strCalling
            boolGetArmAccessBusy = False
        Catch ex As Exception
            ' A failure clears both flags, which also releases access held by anyone else.
            boolGetArmAccessBusy = False
            boolArmInterfaceBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in subGetArmAccess :  " & ex.ToString)
        End Try
    End Sub 'subGetArmAccess
    ''' <summary>
    ''' Only the interface flag needs clearing; subGetArmAccess already drops the acquisition flag
    ''' before returning.
    ''' </summary>
    Public Sub subReleaseArmAccess()
        boolArmInterfaceBusy = False
    End Sub 'subReleaseArmAccess
    ''' <summary>
    ''' Drives the arm to the desired angles by closed-loop correction. Each pass commands set
    ''' points, waits for motion to end, reads the actual angles, and adds the wrapped error
    ''' (desired minus actual) to the next set point. The loop stops when both errors are under 0.5°
    ''' and their sum under 0.3°, after intIterations + 1 passes, or on shutdown.
    ''' </summary>
    Public Sub subMoveArmToNewAngles(ByRef taaDesiredArmAngles As frmArm.typeArmAngles, ByRef intIterations As Integer)
        Dim eventSetNewAngles As DelegateMoveArm

        Dim taaActualArmAngles As frmArm.typeArmAngles

        Dim taaSetAngle As frmArm.typeArmAngles
        Dim intCount As Integer
        Dim strCalling As String
        Dim sngShoulderCurrentAngle As Single
        Dim sngElbowCurrentAngle As Single
        Dim sngShoulderAngleError As Single
        Dim sngElbowAngleError As Single
        Dim sngShoulderError1 As Single

        Try
            ' Servo work runs on the form's UI thread; calls from other threads are re-issued
            ' there through Invoke.
            If Me.InvokeRequired Then
                eventSetNewAngles = New DelegateMoveArm(AddressOf subMoveArmToNewAngles)
                Me.Invoke(eventSetNewAngles, New Object() {taaDesiredArmAngles, intIterations})
            Else
                ' A move requested while another caller holds arm access, or while stopped, is
                ' dropped rather than queued.
                If boolArmInterfaceBusy Or boolStop Then Exit Sub

                taaSetAngle = ftnArmAnglesCompensatedForDeflection(taaDesiredArmAngles)
                sngShoulderAngleError = 0
                sngElbowAngleError = 0
                sngShoulderError1 = 0
                intCount = 0
                ' Torque limit 1023 is set before the move.
                Call subSetTorqueLimit(1023)
                strCalling = "subMoveArmToNewAngles"
                ' Access is held across all passes, which is why the wait below is called with
                ' False; asking for access again would block on this method's own busy flag until
                ' the 15 s timeout.
                Call subGetArmAccess(strCalling)
                Do
                    intCount += 1
                    sngShoulderCurrentAngle = ftnConvertTo180(taaSetAngle.sngShoulder + sngShoulderAngleError)
                    taaSetAngle.sngShoulder = sngShoulderCurrentAngle
                    ' The elbow set point also gets the previous shoulder error minus the current
                    ' one. Example: desired shoulder 40 read back as 39.2 gives a shoulder error
                    ' of 0.8, so the next shoulder set point rises by 0.8.
                    sngElbowCurrentAngle = ftnConvertTo180(taaSetAngle.sngElbow + sngElbowAngleError + sngShoulderError1 - sngShoulderAngleError)
                    taaSetAngle.sngElbow = sngElbowCurrentAngle
                    Call ftnSetShoulderAngle(taaSetAngle.sngShoulder)
                    ' The elbow servo receives the elbow angle relative to the desired shoulder
                    ' angle, the same relative measure ftnElbowSpringOffsetDegrees uses.
                    Call ftnSetElbowAngle(taaSetAngle.sngElbow - taaDesiredArmAngles.sngShoulder)
                    Call ftnSetWristRotateAngle(taaSetAngle.sngWristRotate)
                    Call ftnSetGripperAngle(taaSetAngle.sngGripperOpening)
                    Call subWait_ForArmToStopMoving(False)
                    taaActualArmAngles = ftnGetArmAngles(False)
                    sngShoulderError1 = sngShoulderAngleError
                    sngShoulderAngleError = ftnConvertTo180(ftnConvertTo180(taaDesiredArmAngles.sngShoulder) - taaActualArmAngles.sngShoulder)
                    sngElbowAngleError = ftnConvertTo180(ftnConvertTo180(taaDesiredArmAngles.sngElbow) - taaActualArmAngles.sngElbow)
                    If boolDebugArm Then
                        frmDebug.subWriteLogs(" subMoveArmToNewAngles :  " & intCount & "   Shoulder Desired  " & taaDesiredArmAngles.sngShoulder & "  , Actual " & taaArmAngles.sngShoulder & "  , Set " & taaSetAngle.sngShoulder & "   Error " & sngShoulderAngleError)
                        frmDebug.subWriteLogs(" subMoveArmToNewAngles :  " & intCount & "      Elbow Desired  " & taaDesiredArmAngles.sngElbow & "  , Actual " & taaArmAngles.sngElbow & "  , Set " & taaSetAngle.sngElbow & "   Error " & sngElbowAngleError)
                    End If
                Loop Until (Math.Abs(sngShoulderAngleError + sngElbowAngleError) < 0.3 And Math.Abs(sngShoulderAngleError) < 0.5 And Math.Abs(sngElbowAngleError) < 0.5) _
                        Or intCount > intIterations Or boolShutDown
                Call subReleaseArmAccess()
                ' The shared angles become the last values read back.
                taaArmAngles = taaActualArmAngles
            End If
        Catch ex As Exception
            ' Releases interface access if a pass throws, so later moves are not blocked.
            boolArmInterfaceBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in subMoveArmToNewAngles :  " & ex.ToString)
        End Try
    End Sub 'subMoveArmToNewAngles
    ''' <summary>
    ''' Predicts how far the shoulder and elbow will sag for the desired pose and returns angles
    ''' pre-bent by that amount; wrist and gripper pass through unchanged. The deflections are
    ''' stored in shared fields for ftnArmAnglesCorrectedForDeflection. In simulation the angles
    ''' return untouched and the stored deflections keep their old values.
    ''' </summary>
    Public Function ftnArmAnglesCompensatedForDeflection(taaDesiredArmAngles As frmArm.typeArmAngles) As typeArmAngles
        Try
            ftnArmAnglesCompensatedForDeflection = taaDesiredArmAngles
            If boolSimulatedMovement Then
                Exit Function
            End If
            Dim tjcLocaljointCoordinates As typeJointCoordinate

            Dim sngX As Single
            Dim sngY As Single

            tjcLocaljointCoordinates = ftnForwardKinematicsCoordinates(taaDesiredArmAngles)

            ' Squared lever ratios over 207 mm. Example: a gripper end 207 mm from the elbow in Y
            ' gives sngY = 1 and the full elbow spring offset; at 103.5 mm it gives 0.25.
            sngX = (Math.Abs(tjcLocaljointCoordinates.tpcGripperEnd.Y - Math.Max(tjcLocaljointCoordinates.tpcShoulder.Y, tjcLocaljointCoordinates.tpcElbow.Y)) / 207) ^ 2
            sngY = (Math.Abs(tjcLocaljointCoordinates.tpcGripperEnd.Y - tjcLocaljointCoordinates.tpcElbow.Y) / 207) ^ 2
            sngShoulderDeflection = (sngX * 207 + tjcLocaljointCoordinates.tpcElbow.Y - tjcLocaljointCoordinates.tpcShoulderBase.Y) / 382 * 10 - ftnShoulderSpringOffsetDegrees(taaDesiredArmAngles.sngShoulder)

            sngElbowDeflection = sngY * ftnElbowSpringOffsetDegrees(taaDesiredArmAngles.sngElbow, taaDesiredArmAngles.sngShoulder)


            ' Both compensated angles go through ftnJointAngleVerify before use.
            ftnArmAnglesCompensatedForDeflection.sngShoulder = ftnJointAngleVerify(taaDesiredArmAngles.sngShoulder + sngShoulderDeflection)
            ftnArmAnglesCompensatedForDeflection.sngElbow = ftnJointAngleVerify(taaDesiredArmAngles.sngElbow + sngElbowDeflection)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnArmAnglesCompensatedForDeflection :  " & ex.ToString)
        End Try
    End Function 'ftnArmAnglesCompensatedForDeflection
    ''' <summary>
    ''' Undoes the compensation on angles read from the servos by subtracting the deflections last
    ''' stored by ftnArmAnglesCompensatedForDeflection, so it matches only the pose most recently
    ''' compensated.
    ''' </summary>
    Public Function ftnArmAnglesCorrectedForDeflection(taaArmAnglesReadFromServos As typeArmAngles) As typeArmAngles
        Try
            ftnArmAnglesCorrectedForDeflection = taaArmAnglesReadFromServos
            If boolSimulatedMovement Then
                Exit Function
            End If
            ftnArmAnglesCorrectedForDeflection.sngShoulder = ftnJointAngleVerify(taaArmAnglesReadFromServos.sngShoulder - sngShoulderDeflection)
            ftnArmAnglesCorrectedForDeflection.sngElbow = ftnJointAngleVerify(taaArmAnglesReadFromServos.sngElbow - sngElbowDeflection)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnArmAnglesCorrectedForDeflection :  " & ex.ToString)
        End Try
    End Function 'ftnArmAnglesCorrectedForDeflection
    ''' <summary>
    ''' Offset grows linearly as the elbow-to-shoulder angle falls below 15°, clamped at 0 above.
    ''' Example: factor 2, elbow 5, shoulder 40 gives relative -35, so 2*50/100 = 1.0°.
    ''' </summary>
    Public Function ftnElbowSpringOffsetDegrees(ByRef sngElbowAngle As Single, ByRef sngShoulderAngle As Single) As Single
        Try
            Dim sngRelativeAngle As Single

            sngRelativeAngle = sngElbowAngle - sngShoulderAngle
            ftnElbowSpringOffsetDegrees = Math.Max(sngArmElbowSpringFactor * -(sngRelativeAngle - 15) / 100, 0)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnElbowSpringOffsetDegrees :  " & ex.ToString)
        End Try
    End Function 'ftnElbowSpringOffsetDegrees ' reports only positive numbers
    Public Function ftnShoulderSpringOffsetDegrees(ByRef sngShoulderAngle As Single) As Single
        Try
            ' Shoulder Spring location is 95 + 10 mm from origin of PI (shoulder pivot) along PI combined orientation line, where PI = control point along mounting piece between Shoulder and Elbow

            Dim tpcShoulderSpringBasePosition As typePointCoordinate
            Dim tpcShoulderSpringRotationPoint As typePointCoordinate


            Dim sngSpringExtetension_mm As Single

            ' Spring length is the distance from a fixed base point at shoulder-base height to a
            ' point 95 mm out along the shoulder angle and 10 mm perpendicular to it, less 85 mm
            ' of slack. The result gets 5 mm more for negative shoulder angles and is scaled by
            ' factor/120. Example: distance 125 mm gives 40 mm; factor 3 gives 1.0°. The origin is
            ' the current shared shoulder base.
            tpcShoulderSpringBasePosition = ftnConvertToTPC(0, 0, intShoulderBaseZ_mm)
            tpcShoulderSpringRotationPoint = ftnPointFromPoint(tjcJointCoordinates.tpcShoulderBase, 95, sngShoulderAngle, 0)
            tpcShoulderSpringRotationPoint = ftnPointFromPoint(tpcShoulderSpringRotationPoint, 10, sngShoulderAngle + 90, 0)
            sngSpringExtetension_mm = Math.Max(ftnDistanceBetweenPoints_mm(tpcShoulderSpringRotationPoint, tpcShoulderSpringBasePosition) - 85, 0)
            If sngShoulderAngle < 0 Then sngSpringExtetension_mm += 5
            ftnShoulderSpringOffsetDegrees = sngArmShoulderSpringFactor * sngSpringExtetension_mm / 120
            If boolDebugArm Then frmDebug.subWriteLogs(" ftnShoulderSpringOffsetDegrees :  sngSpringExtetension_mm / ftnShoulderSpringOffsetDegrees= " & sngSpringExtetension_mm & " / " & ftnShoulderSpringOffsetDegrees)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnShoulderSpringOffsetDegrees :  " & ex.ToString)
        End Try
    End Function 'ftnShoulderSpringOffsetDegrees
#Region "Arm functions calling Dynamixel hardware modules"
    ''' <summary>
    ''' Polls the moving flag of servos 3, 7, 6 and 4 until none reports 1, for at most 10 s, or
    ''' until shutdown or disconnect. Each poll refreshes the shared angles and joint coordinates so
    ''' the pose follows the motion. Pass True only when the caller does not already hold arm
    ''' access.
    ''' </summary>
    Public Sub subWait_ForArmToStopMoving(ByRef boolGetAccess As Boolean)
        Dim timeTimeOut As DateTime
        Try
            If Not boolArmConnected Then Exit Sub
            If boolGetAccess Then
                Call subGetArmAccess("subWait_ForArmToStopMoving")
            End If
            timeTimeOut = Now.AddMilliseconds(10000)
            Do While Now < timeTimeOut And Not boolShutDown And boolArmConnected _
                    And (UnSafeNativeMethods.dxl_read_word(3, constMoving) = 1 Or UnSafeNativeMethods.dxl_read_word(7, constMoving) = 1 _
                        Or UnSafeNativeMethods.dxl_read_word(6, constMoving) = 1 Or UnSafeNativeMethods.dxl_read_word(4, constMoving) = 1)
                taaArmAngles = ftnGetArmAngles(False)
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
            Loop
            If boolGetAccess Then
                Call subReleaseArmAccess()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subWait_ForArmToStopMoving :  " & ex.ToString)
        End Try
    End Sub 'subWait_ForArmToStopMoving
#End Region
#End Region
End Class
End Namespace
