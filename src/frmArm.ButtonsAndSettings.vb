' Shows servo status and drives the arm's home, reset and stop actions, and keeps the per-object
' settings in taoObjectArray in step with the form's up/down and text controls. Arm-touching
' actions first check boolArmConnected or take arm access through subGetArmAccess and give it back
' with subReleaseArmAccess, and they read or write servos 2 to 7 through UnSafeNativeMethods.
' Selecting an object pushes its stored values into the controls, and the controls' ValueChanged
' handlers write edits back only when the control has focus or boolLocationFocused is set. Almost
' every handler clears boolLocationFocused, so only a click on updnX or updnY lets values that
' arrive later from code be stored as the object's location.
Imports System.IO
Imports System.Threading

Namespace TorreRio
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

#Region "TorreRio 4"

    ''' <summary>
    ''' Reads the load word for one servo and maps the upper half of its range to negatives: values
    ''' up to 1023 pass through, and 1024 to 2047 become 0 to -1023, so a raw 1100 returns -76. If
    ''' the read throws, the return value is never assigned and the caller gets 0. The ByRef
    ''' argument is only read.
    ''' </summary>
    Public Function ftnGetDynaLoad(ByRef intServoID As Integer) As Integer
        'Refer to datasheet as a guide to this code
        Try
            ftnGetDynaLoad = UnSafeNativeMethods.dxl_read_word(intServoID, constLoad)
            If ftnGetDynaLoad > 1023 Then ftnGetDynaLoad = -(ftnGetDynaLoad - 1024)
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetDynaLoad :  " & Exep.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a fixed-width table with one row per servo 2 to 7 and shows it in rtbDynaParam. The
    ''' box is written only after every row is built, so an exception leaves the old text in place.
    ''' </summary>
    Public Sub subDisplayDynaParameters()
        Try
            Dim strParam As String = "Joint    | Goal  Actual Angle  Load  Temp"
            strParam = strParam & vbNewLine & "=========================================="
            Dim intGoal, intActual, tempLoad, intAngle, intTemp As Integer
            Dim strJoint As String = ""
            ' The loop never reaches 1, so no Base row is ever printed.
            For i As Integer = 2 To 7
                Select Case i
                    Case 1
                        strJoint = "Base |"
                    Case 2
                        strJoint = "-Shoulder|"
                    Case 3
                        strJoint = "Shoulder |"
                    Case 4
                        strJoint = "Elbow    |"
                    Case 5
                        strJoint = "-Elbow   |"
                    Case 6
                        strJoint = "Wrist R  |"
                    Case 7
                        strJoint = "Gripper  |"
                End Select
                ' Without a live arm the rows are worked out from taaArmAngles: goal equals
                ' actual, load is 0 and temperature is a fixed 22. Rows 2 and 3 show the same
                ' shoulder value, and rows 4 and 5 both show elbow minus shoulder.
                If Not boolArmConnected Then
                    Select Case i
                        Case 2
                            intActual = ftnDegreeToPosition(taaArmAngles.sngShoulder)
                        Case 3
                            intActual = ftnDegreeToPosition(taaArmAngles.sngShoulder)
                        Case 4
                            intActual = ftnDegreeToPosition(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                        Case 5
                            intActual = ftnDegreeToPosition(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                        Case 6
                            intActual = ftnDegreeToPosition(taaArmAngles.sngWristRotate)
                        Case 7
                            intActual = ftnDegreeToPosition(taaArmAngles.sngWrist)
                    End Select
                    intGoal = intActual
                    tempLoad = 0
                    intAngle = CInt(ftnPositionToDegree(CShort(intActual)))
                    intTemp = 22
                Else
                    ' With a live arm each value is read from the servo itself. The goal column is
                    ' the word at address 30, the same address that reset and stop write to.
                    intActual = UnSafeNativeMethods.dxl_read_word(i, constPresentPosition)
                    intGoal = UnSafeNativeMethods.dxl_read_word(i, 30)
                    tempLoad = ftnGetDynaLoad(i)
                    intAngle = CInt(Math.Round(ftnPositionToDegree(CShort(intActual))))
                    intTemp = UnSafeNativeMethods.dxl_read_byte(i, constTemperature)
                End If
                ' Column widths 6, 7, 6, 6, 6 line the numbers up under the header text.
                strParam = strParam & vbNewLine & strJoint & intGoal.ToString.PadLeft(6) & intActual.ToString.PadLeft(7) & intAngle.ToString.PadLeft(6) & tempLoad.ToString.PadLeft(6) & intTemp.ToString.PadLeft(6)
            Next
            rtbDynaParam.Text = strParam
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDisplayDynaParameters :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it re-invokes itself through DelegateHome
    ''' and waits, so the arm move always runs on the form's thread.
    ''' </summary>
    Public Sub subHome(boolSetGripperToOpen As Boolean)
        Try
            If Me.InvokeRequired Then
                Dim d As New DelegateHome(AddressOf subHome)
                Me.Invoke(d, New Object() {boolSetGripperToOpen})
            Else
                boolLocationFocused = False
                If boolDebugArm Then frmDebug.subWriteLogs(" subHome: boolSetGripperToOpen = " & boolSetGripperToOpen)
                ' Starts from taaArmAngles, so fields not set below keep their present values.
                ' Shoulder goes to 112 and elbow and wrist go to 0.
                Dim taaNewAngles As typeArmAngles
                taaNewAngles = taaArmAngles
                taaNewAngles.sngShoulder = 112
                taaNewAngles.sngElbow = 0
                taaNewAngles.sngWrist = 0
                ' Only a true argument also opens the gripper to sngGripperOpenAngle and zeroes
                ' the wrist rotation. A false argument keeps the gripper and rotation as they are.
                If boolSetGripperToOpen = True Then
                    taaNewAngles.sngGripperOpening = sngGripperOpenAngle
                    taaNewAngles.sngWristRotate = 0
                End If
                subMoveArmToNewAngles(taaNewAngles, 1)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subHome :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' With no arm, or when movement is simulated, the arm's angles are homed without touching the
    ''' gripper. Otherwise every servo is held where it stands.
    ''' </summary>
    Private Sub butReset_Click() Handles butReset.Click
        Try
            boolLocationFocused = False
            boolStop = False
            If Not boolArmConnected Or boolSimulatedMovement Then
                subHome(False)
            ElseIf boolStop = False And boolShutDown = False Then
                ' butStop_Click takes and releases arm access by itself, and it does so before
                ' access is taken again below. It also sets boolStop, so boolStop is True when a
                ' reset on a live arm ends.
                butStop_Click()
                subGetArmAccess("butReset_Click")
                For intI As Integer = 2 To 7 Step 1
                    ' Copies each servo's present position to address 30 so it stays where it is.
                    UnSafeNativeMethods.dxl_write_word(intI, 30, UnSafeNativeMethods.dxl_read_word(intI, constPresentPosition))
                Next
                subReleaseArmAccess()
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In butReset_Click :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub butHome_Click() Handles butHome.Click
        Try
            boolLocationFocused = False
            boolStop = False
            If boolDebugArm Then frmDebug.subWriteLogs(" ===============================  butHome_Click :  START")
            ' boolStop was just cleared, so only boolShutDown can stop the home move here.
            If boolStop = False And boolShutDown = False Then
                ' GetAsyncKeyState returns a Short, and any nonzero value converts to True, so a
                ' key state that has only the low bit set also counts as held.
                If NativeMethods.GetAsyncKeyState(System.Windows.Forms.Keys.LShiftKey) Then
                    'This shiftkey/click combinaiton calls subHome with boolSetGripperToOpen = false
                    '  this mimics the original TorreRio 3 home button function where it just reset the arm
                    '  without resetting the gripper to open.
                    subHome(False)
                Else
                    subHome(True)
                End If
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In butHome_Click :  " & Exep.ToString)

        End Try
    End Sub


    ''' <summary>
    ''' Only acts on a live arm. For servos 2 to 7 it writes the present position to address 30,
    ''' then sets boolStop. With no arm connected, boolStop is left as it was.
    ''' </summary>
    Private Sub butStop_Click() Handles butStop.Click
        Try
            boolLocationFocused = False
            If boolArmConnected Then
                subGetArmAccess("butStop_Click")
                For intI As Integer = 2 To 7 Step 1
                    UnSafeNativeMethods.dxl_write_word(intI, 30, UnSafeNativeMethods.dxl_read_word(intI, constPresentPosition))
                Next
                subReleaseArmAccess()
                boolStop = True
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In butStop_Click :  " & Exep.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Also handles textboxName.TextChanged, so typing a name runs this too.
    ''' </summary>
    Private Sub UpDnObject_ValueChanged() Handles UpDnObject.ValueChanged, textboxName.TextChanged
        Try
            ' Clearing the flag here also means the updnX and updnY handlers will not store the
            ' values assigned further down, because those controls do not have focus.
            boolLocationFocused = False
            Dim strObjectFile As String = taoObjectArray(Convert.ToInt32(UpDnObject.Value)).strName

            picObject.Visible = False
            Dim imageOld As Image = imageObject
            ' The first match wins, checking bmp, gif, jpeg, tiff and png in the first folder,
            ' then the same five in the second. Dir returns an empty string when nothing matches.
            If boolEnableRcc Then
                '  Finds if there is a matching file in the expected locations, starting with Program Files (first 32-bit computers, then 64-bit computers)
                If Dir("c:\Program Files\ER1\objects\" & strObjectFile & ".bmp") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files\ER1\objects\" & strObjectFile & ".bmp")

                ElseIf Dir("c:\Program Files\ER1\objects\" & strObjectFile & ".gif") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files\ER1\objects\" & strObjectFile & ".gif")

                ElseIf Dir("c:\Program Files\ER1\objects\" & strObjectFile & ".jpeg") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files\ER1\objects\" & strObjectFile & ".jpeg")

                ElseIf Dir("c:\Program Files\ER1\objects\" & strObjectFile & ".tiff") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files\ER1\objects\" & strObjectFile & ".tiff")

                ElseIf Dir("c:\Program Files\ER1\objects\" & strObjectFile & ".png") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files\ER1\objects\" & strObjectFile & ".png")

                ElseIf Dir("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".bmp") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".bmp")

                ElseIf Dir("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".gif") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".gif")

                ElseIf Dir("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".jpeg") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".jpeg")

                ElseIf Dir("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".tiff") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".tiff")

                ElseIf Dir("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".png") <> "" Then
                    picObject.Visible = True
                    imageObject = Image.FromFile("c:\Program Files (x86)\ER1\objects\" & strObjectFile & ".png")

                End If
            End If

            ' When no file matched, or boolEnableRcc is off, imageObject still holds the previous
            ' image. The small picture box is hidden, but the large view keeps showing that image.
            picObject.Image = imageObject
            frmLM_Image.picLM_Large.Image = imageObject
            ' The old image is disposed only once a new one has replaced it, so an image that is
            ' still shown is never disposed.
            If imageOld IsNot Nothing AndAlso imageOld IsNot imageObject Then imageOld.Dispose()
            ' This skips the textbox while it has focus, so the text the user is typing is not
            ' overwritten, and when it already holds the name, since this also handles its
            ' TextChanged.
            If Not textboxName.Focused And textboxName.Text <> taoObjectArray(Convert.ToInt32(UpDnObject.Value)).strName Then textboxName.Text = taoObjectArray(Convert.ToInt32(UpDnObject.Value)).strName
            ' Setting these controls fires their ValueChanged handlers, but those handlers store
            ' values only for a focused control or while boolLocationFocused is set, so nothing is
            ' written back here.
            updnX.Value = taoObjectArray(Convert.ToInt32(UpDnObject.Value)).tmcLocation.X
            updnY.Value = taoObjectArray(Convert.ToInt32(UpDnObject.Value)).tmcLocation.Y
            updnHeight.Value = (taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intObjectHeight)
            updnOrientation.Value = (taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intOrientation)
            updnRotation.Value = (taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intRotation)
            upDnGripOffset.Value = (taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intGripOffset_mm)
            updnGripOffsetY.Value = (taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intGripOffsetY_mm)
            updnGripOffsetX.Value = (taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intGripOffsetX_mm)


        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In UpDnObject_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Only keystrokes in the focused box rename the selected object and mark settings as changed.
    ''' Text set by code while another control has focus is ignored.
    ''' </summary>
    Private Sub textboxName_TextChanged() Handles textboxName.TextChanged
        Try
            boolLocationFocused = False
            If textboxName.Focused Then
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).strName = textboxName.Text
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In textboxName_TextChanged :  " & Exep.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' A mouse click on the focused X box arms boolLocationFocused. While it stays set, X and Y
    ''' changes made by code, for example through subUpdateObjectLocation, are stored in the
    ''' selected object. Any other handler that clears the flag ends this.
    ''' </summary>
    Private Sub updnX_MouseClick() Handles updnX.MouseClick
        Try
            If updnX.Focused Then boolLocationFocused = True
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnX_MouseClick :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub updny_MouseClick(sender As Object, e As EventArgs) Handles updnY.MouseClick
        Try
            If updnY.Focused Then boolLocationFocused = True
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updny_MouseClick :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' subCheckMapArrayLimits gets both coordinates before X is stored. Convert.ToInt32 on a
    ''' Decimal rounds halves to even, so 12.5 is stored as 12.
    ''' </summary>
    Private Sub updnX_ValueChanged() Handles updnX.ValueChanged
        Try
            If updnX.Focused Or boolLocationFocused Then
                boolSettingsChanged = True
                subCheckMapArrayLimits(updnX.Value, updnY.Value)
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).tmcLocation.X = Convert.ToInt32(updnX.Value)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnX_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors updnX_ValueChanged for Y, and passes the current X with the new Y to the limit
    ''' check.
    ''' </summary>
    Private Sub updnY_ValueChanged() Handles updnY.ValueChanged
        Try
            If updnY.Focused Or boolLocationFocused Then
                boolSettingsChanged = True
                subCheckMapArrayLimits(updnX.Value, updnY.Value)
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).tmcLocation.Y = Convert.ToInt32(updnY.Value)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnY_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Lets code on any thread move the X and Y boxes. It marshals to the UI thread through
    ''' DelegateUpdateObjectLocation, so the ValueChanged handlers always run on the form's thread.
    ''' The location is stored only if boolLocationFocused is set at that moment.
    ''' </summary>
    Public Sub subUpdateObjectLocation(tmcLocation As typeMapCoordinate)
        Try
            If Me.InvokeRequired Then
                Dim D As New DelegateUpdateObjectLocation(AddressOf subUpdateObjectLocation)
                Me.Invoke(D, New Object() {tmcLocation})
            Else
                updnX.Value = tmcLocation.X
                updnY.Value = tmcLocation.Y
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subUpdateObjectLocation :  " & Exep.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' This handler, and the orientation, rotation and grip-offset ones after it, store a value
    ''' only while their own control has focus. They also clear boolLocationFocused, so editing any
    ''' of them ends location capture.
    ''' </summary>
    Private Sub updnHeight_ValueChanged() Handles updnHeight.ValueChanged
        Try
            If updnHeight.Focused Then
                boolLocationFocused = False
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intObjectHeight = Convert.ToInt32(updnHeight.Value)
            End If

        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnY_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub updnOrientation_ValueChanged() Handles updnOrientation.ValueChanged
        Try
            If updnOrientation.Focused Then
                boolLocationFocused = False
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intOrientation = Convert.ToInt32(updnOrientation.Value)
            End If

        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnY_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub updnRotation_ValueChanged() Handles updnRotation.ValueChanged
        Try
            If updnRotation.Focused Then
                boolLocationFocused = False
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intRotation = Convert.ToInt32(updnRotation.Value)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnRotation_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub upDnGripOffsetX_ValueChanged() Handles updnGripOffsetX.ValueChanged
        Try
            If updnGripOffsetX.Focused Then
                boolLocationFocused = False
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intGripOffsetX_mm = Convert.ToInt32(updnGripOffsetX.Value)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In upDnGripOffsetX_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub upDnGripOffsetY_ValueChanged() Handles updnGripOffsetY.ValueChanged
        Try
            If updnGripOffsetY.Focused Then
                boolLocationFocused = False
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intGripOffsetY_mm = Convert.ToInt32(updnGripOffsetY.Value)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In upDnGripOffsetY_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub upDnGripOffset_ValueChanged() Handles upDnGripOffset.ValueChanged
        Try
            If upDnGripOffset.Focused Then
                boolLocationFocused = False
                boolSettingsChanged = True
                taoObjectArray(Convert.ToInt32(UpDnObject.Value)).intGripOffset_mm = Convert.ToInt32(upDnGripOffset.Value)
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In upDnGripOffset_ValueChanged :  " & Exep.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' boolGetObjectBusy keeps a second fetch from starting while one is running. With left Shift
    ''' held it runs the fridge delivery for the selected object; otherwise it drives to and picks
    ''' up that object. The function's return value is discarded.
    ''' </summary>
    Private Sub butPickUp_Click() Handles butPickUp.Click
        Try
            boolLocationFocused = False
            boolStop = False
            If boolGetObjectBusy = False Then     '  If there isn't an instance of get object already running
                If NativeMethods.GetAsyncKeyState(System.Windows.Forms.Keys.LShiftKey) Then
                    Call subDeliverFromFridge(Convert.ToInt32(UpDnObject.Value))
                Else
                    Call ftnDriveToAndGetObject(Convert.ToInt32(UpDnObject.Value))
                End If
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In butPickUp_Click :  " & Exep.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Reads one servo's registers and shows them, with the servo number taken from updnServo.
    ''' </summary>
    Private Sub MoreDetails_Click() Handles butMoreDetails.Click
        Dim intServoID As Integer
        Try
            intServoID = updnServo.Value
            boolLocationFocused = False
            ' MsgBox is modal and arm access is released only after it closes, so other code
            ' waiting for arm access blocks while the box is open.
            subGetArmAccess("MoreDetails_Click")
            ' The operands are read left to right, so the timeout line reports dxl_get_result
            ' after the torque-enable read. Voltage bytes are scaled by 0.1, so a byte of 120
            ' prints as 12V.
            MsgBox("DYNAMIXEL # " & intServoID & ":  " & vbCrLf &
                "Goal (R) = " & UnSafeNativeMethods.dxl_read_word(intServoID, 30) & vbCrLf &
                "Present Position = " & UnSafeNativeMethods.dxl_read_word(intServoID, constPresentPosition) & vbCrLf &
                "Speed = " & UnSafeNativeMethods.dxl_read_word(intServoID, 32) & vbCrLf &
                "CW Angle Limit = " & UnSafeNativeMethods.dxl_read_word(intServoID, 6) & vbCrLf &
                "CCW Angle Limit = " & UnSafeNativeMethods.dxl_read_word(intServoID, 8) & vbCrLf &
                "CW Compliance = " & UnSafeNativeMethods.dxl_read_byte(intServoID, constCWComplianceMargin) & vbCrLf &
                "CCW Compliance = " & UnSafeNativeMethods.dxl_read_byte(intServoID, constCCWComplianceMargin) & vbCrLf &
                "Torque Limit = " & UnSafeNativeMethods.dxl_read_word(intServoID, constTorqueLimit) & vbCrLf &
               "Torque Enable = " & UnSafeNativeMethods.dxl_read_byte(intServoID, constTorqueEnable) & vbCrLf &
                "Timeout = " & (UnSafeNativeMethods.dxl_get_result() = 6) & vbCrLf &
                "High limit T = " & UnSafeNativeMethods.dxl_read_byte(intServoID, constHiTemperature) & vbCrLf &
               "Temperature = " & UnSafeNativeMethods.dxl_read_byte(intServoID, constTemperature) & vbCrLf &
                "Low limit V = " & UnSafeNativeMethods.dxl_read_byte(intServoID, 12) * 0.1 & "V" & vbCrLf &
                "High limit V = " & UnSafeNativeMethods.dxl_read_byte(intServoID, 13) * 0.1 & "V" & vbCrLf &
                "Voltage = " & UnSafeNativeMethods.dxl_read_byte(intServoID, 42) * 0.1 & "V" & vbCrLf &
                "Alarm Shutdown = " & UnSafeNativeMethods.dxl_read_byte(intServoID, constAlarmShutDown))
            subReleaseArmAccess()
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In subDisplayDynamixelValues :  " & Exep.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Only an edit in the focused box updates intArmComPort and marks settings as changed. This
    ''' handler does not reconnect the arm.
    ''' </summary>
    Private Sub updnComPort_ValueChanged() Handles updnComPort.ValueChanged
        Try
            boolLocationFocused = False
            If updnComPort.Focused Then
                boolSettingsChanged = True
                intArmComPort = updnComPort.Value
            End If
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In updnComPort_ValueChanged :  " & Exep.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Clicking the arm status label calls subArmLoad(True) again.
    ''' </summary>
    Private Sub tsslArmStatus_Click(sender As Object, e As EventArgs) Handles tsslArmStatus.Click
        Try
            boolLocationFocused = False
            subArmLoad(True)  'calling the load command again will attempt to reconect the arm
        Catch Exep As Exception
            frmDebug.subWriteLogs(" EXCEPTION In tsslArmStatus_Click :  " & Exep.ToString)
        End Try
    End Sub

    Private Sub upDnGripOffset_ValueChanged(sender As Object, e As EventArgs)

    End Sub
#End Region
End Class
End Namespace
