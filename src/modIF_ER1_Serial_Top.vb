' Translates text commands for the ER1 robot, such as "move 90" or "battery", into serial
' motor-controller commands and returns a text reply. ftnER1_SerialCommand splits the command and
' dispatches on its first word. The helpers build controller packets through
' ftnSendER1SerialCommand, with axis 0 and axis 1 as the two wheels. A move resets both wheels,
' loads relative step counts, power and velocity, and sends Update; ftnMoveCommand then polls the
' event status until motion ends, refreshing the dead-reckoned pose on each pass. Shared
' module-level state such as strTypeOfMove, boolStop, tbpBotPose and timeMoveCommandSent links
' these steps, and the nested classes hold opcode and default constants that match many of the
' literal numbers in the calls.
Namespace TorreRio
Module modIF_ER1_Serial_Top

    ''' <summary>
    ''' Returns the reply text for one command. The reply is the empty string when simulated
    ''' movement is on and the command is not "play", when the first word is not recognised, when
    ''' "move" arrives while boolStop is set, or when an exception is caught. Example: "move 30"
    ''' with strTypeOfMove = "Fwd" runs ftnMoveCommand, blocks until the wheels stop, and returns
    ''' "OK".
    ''' </summary>
    Public Function ftnER1_SerialCommand(ByRef strCommand As String) As String
        ' This is the interface between TorreRio commands and the ER1 serial commands.
        ' It parses, simulates, etc...

        Dim strReturnValue As String

        'load the return value with the current values
        strReturnValue = ""

        Try

            Dim strParsedText() As String

            ' Splitting on single spaces means repeated spaces yield empty tokens, so "move  30"
            ' puts "" in slot 1 and Val reads it as 0. An empty command gives one empty token and
            ' matches no case.
            strParsedText = strCommand.Split(" "c)

            ' In simulation only "play" goes on to dispatch; every other command skips both
            ' dispatch and logging and returns the empty string.
            If boolSimulatedMovement = False Or strParsedText(0) = "play" Then

                Select Case strParsedText(0)
                    Case "move"
                        ' A pending stop suppresses new moves, and the reply then stays empty
                        ' rather than "OK".
                        If boolStop = False Then strReturnValue = ftnMoveCommand(strParsedText, strCommand)
                    Case "battery"
                        strReturnValue = ftnGetBattery(strParsedText, strCommand)
                    Case "input"
                        ' Only "input analog ..." is handled; a bare "input" or any other second
                        ' word returns empty, and this guard keeps strParsedText(1) from being
                        ' read past the end.
                        If UBound(strParsedText) > 0 Then
                            Select Case strParsedText(1)
                                Case "analog"
                                    strReturnValue = ftnGetAnalog(strParsedText, strCommand)
                            End Select
                        End If
                    Case "play"
                        strReturnValue = ftnSpeak(strCommand)
                    Case "position"
                        strReturnValue = ftnGetPosition(strParsedText)
                    Case "bumper"
                        strReturnValue = ftnGetBumper(strParsedText, strCommand)
                    Case "stop"
                        strReturnValue = ftnStop(strParsedText, strCommand)
                End Select

                ' boolDebugER1IF picks which frmDebug log receives the sent/received trace; both
                ' branches write the same four lines, including for unrecognised commands.
                If boolDebugER1IF Then
                    My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Purple, " }}}}}}}}}}==== ")
                    My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Purple, " }}}}}}}}}}====     Sent to Bot:    " & strCommand)
                    My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Purple, " }}}}}}}}}}====     Received From Bot: " & strReturnValue)
                    My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Purple, " }}}}}}}}}}==== ")
                Else
                    ' Don't know why the colors do not show up this way...but I'll just have do do the above...
                    ' It's because I have not provided a code to prevent timer interrupts from screwing
                    '   up the flow.  For the above, all lines are added after the first line is added,
                    '   but for the below (without CR/LF), after the first line posts, the timer event is setting
                    '   the font back to black...so, during the second line, the color is black.
                    My.Forms.frmDebug.subDebugLog(System.Drawing.Color.Purple, " }}}}}}}}}}==== ")
                    My.Forms.frmDebug.subDebugLog(System.Drawing.Color.Purple, " }}}}}}}}}}====     Sent to Bot:    " & strCommand)
                    My.Forms.frmDebug.subDebugLog(System.Drawing.Color.Purple, " }}}}}}}}}}====     Received From Bot: " & strReturnValue)
                    My.Forms.frmDebug.subDebugLog(System.Drawing.Color.Purple, " }}}}}}}}}}==== ")
                End If

            End If

        Catch ex As Exception
            ' An exception here is logged, and the reply built so far is returned.
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnER1_SerialCommand " & ex.ToString)
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Runs a blocking move. It sends the turn or forward command chosen by the shared
    ''' strTypeOfMove, not by the command text, then loops until both wheels report done, a
    ''' collision is detected, or boolStop or boolShutDown is set. Each pass updates tbpBotPose and
    ''' the map. The reply is always "OK", even after an exception. If strTypeOfMove is neither
    ''' "Turn" nor "Fwd", no command is sent, the send time keeps its old value, and the loop still
    ''' polls ftnIsMoving.
    ''' </summary>
    Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String

        Dim strReturnValue As String = "OK"
        Dim timeBefore As Date

        Try

            If strTypeOfMove = "Turn" Then
                ftnMoveTurn(strParsedText)
                timeBefore = Now
                ' For a turn the stored send time is set 300 ms before now, while a forward move
                ' stores now; timeMoveCommandSent is the time every dead-reckoning call in this
                ' module receives.
                timeMoveCommandSent = timeBefore.AddMilliseconds(-300)
            ElseIf strTypeOfMove = "Fwd" Then
                ftnMoveFwd(strParsedText)
                timeBefore = Now
                timeMoveCommandSent = timeBefore
            End If


            boolBotIsMoving = True

            ' The whole condition is re-tested every pass, so ftnIsMoving sends two event-status
            ' reads per iteration; a False from ftnIsMoving after a failed read also ends the
            ' loop.
            Do While ftnIsMoving() = True And boolStop = False And boolShutDown = False

                ' A detected collision leaves the loop at once, skipping this pass's pose and map
                ' update; intPowerStopped is applied right after.
                If ftnCheckForCollision() Then Exit Do

                tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, _
                                            0.0! - 0.0! - 0.0!, _
                                            timeMoveCommandSent, _
                                            tbpStartingPose, _
                                            tbpTargetPoseGlobal, _
                                            strTypeOfMove, _
                                            False)

                Call subUpdateMapDuringMove()

            Loop

            ' Power is given as a percent and scaled so that 100 maps to 32768 (50 gives 16384);
            ' subUpdateAll then applies it to both axes.
            Call subSetPower(intPowerStopped * 32768 / 100)
            subUpdateAll()

            ' A final dead-reckoning update runs after the power change, so the last pose is
            ' computed once the loop has ended rather than during the final poll.
            tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, _
                                            0.0! - 0.0! - 0.0!, _
                                            timeMoveCommandSent, _
                                            tbpStartingPose, _
                                            tbpTargetPoseGlobal, _
                                            strTypeOfMove, _
                                            False)

            boolBotIsMoving = False

        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnMoveCommand")
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Turns in place by the angle in strParsedText(1). The angle is padded away from zero by the
    ''' same amount either way: +90 becomes 90 + 4 + 3 = 97 and -90 becomes -90 - (4 + 3) = -97. The
    ''' padded angle becomes the arc length each wheel travels on a circle of diameter
    ''' sngWheelSeparation, then encoder steps. Always returns "OK".
    ''' </summary>
    Public Function ftnMoveTurn(ByRef strParsedText() As String) As String

        Dim strReturnValue As String = "OK"

        Try

            Dim intVelocity As Integer
            Dim intSteps As Integer
            Dim sngAngle As Single
            Dim sngDistCms As Single

            Const cnsVelocity1 As Integer = 4200

            ' Angular velocity scales a base of 4200; a factor of 0.5 gives 2100, rounded to the
            ' nearest Integer on assignment.
            intVelocity = cnsVelocity1 * sngBotAngularVelocity
            sngAngle = Val(strParsedText(1))
            If sngAngle > 0 Then
                sngAngle = sngAngle + (4 + sngAngle / 30)
            Else
                sngAngle = sngAngle - (4 - sngAngle / 30) ' adds 4 deg. Needed because of velocities set great...
            End If
            ' Worked example with sngWheelSeparation = 30 and angle 97: -π × 30 / 360 × 97 ≈
            ' -25.39 cm, and ftnCmsToSteps turns that into about -42181 steps. Positive angles
            ' give negative distances here.
            sngDistCms = -Math.PI * sngWheelSeparation / 360 * sngAngle
            intSteps = ftnCmsToSteps(sngDistCms)

            If boolDebugER1_Serial = True Then My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " sngAngle = " & sngAngle)
            If boolDebugER1_Serial = True Then My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " intSteps = " & intSteps)

            ' subResetWheels reads strTypeOfMove to choose the angular acceleration, which fits
            ' this path because ftnMoveCommand calls here only for "Turn".
            Call subResetWheels(0)
            ' Both wheels get the same sign, -intSteps, where ftnMoveFwd gives them opposite
            ' signs; that sign difference is what separates a turn from a straight move. In the
            ' example each wheel is sent +42181.
            Call subMoveCommand(-intSteps, -intSteps, intVelocity, intVelocity) 'abs max is 52000 at -intSteps and intSteps

        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnMoveTurn")
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Drives straight by the distance in strParsedText(1), given in map units. Forward moves are
    ''' padded by one inch and reverse moves by a third of an inch, both converted to map units. The
    ''' total is then converted to centimetres and to steps with an 80/77 correction. Always returns
    ''' "OK".
    ''' </summary>
    Public Function ftnMoveFwd(ByRef strParsedText() As String) As String


        Dim strReturnValue As String = "OK"

        Try

            Dim intVelocity As Integer
            Dim intSteps As Integer
            Dim sngDistance As Single
            Dim sngDistCms As Single

            Const cnsVelocity1 As Integer = 27000

            intVelocity = cnsVelocity1 * sngBotLinearVelocity
            ' Val reads a leading number and yields 0 for text; 0 takes the Else branch and
            ' becomes a one-third-inch reverse move.
            sngDistance = Val(strParsedText(1))
            If sngDistance > 0 Then
                sngDistance = sngDistance + ftnInchesToMapUnits(1.0!)
            Else
                sngDistance = sngDistance - ftnInchesToMapUnits(0.33333!) ' only go back 1/3".  Backing up causes a little error.
            End If

            sngDistCms = ftnMapUnitsToCm(sngDistance)

            ' Example for 50 cm: 50 × 52000 / 31.3 ≈ 83067 steps, and × 80 / 77 gives about 86303,
            ' rounded on assignment to the Integer.
            intSteps = ftnCmsToSteps(sngDistCms) * 80.0 / 77 'const a 1.0379, empirical 0.8096 * 0.89285 = 0.72272 (18" traveled/18.5" commanded)

            ' Either intSteps or intVelocity must be negative in order for it to move forward
            Call subResetWheels(0)
            ' Through subMoveCommand's parameter order, the first value (-intSteps) goes to axis 1
            ' and the second (+intSteps) to axis 0; the opposite signs give a straight run.
            Call subMoveCommand(-intSteps, intSteps, intVelocity, intVelocity)


        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnMoveFwd")
        End Try

        Return strReturnValue

    End Function

    Public Function ftnMoveCurved(ByRef strParsedText() As String) As String


        Dim strReturnValue As String = "OK"

        Try

            Dim intVelocity As Integer
            Const cnsVelocity1 As Integer = 27000

            intVelocity = cnsVelocity1 * sngBotLinearVelocity

        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnMoveCurved " & ex.ToString)
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Refreshes tbpBotPose by dead reckoning, passing True as the last argument where the move and
    ''' stop paths pass False. It replies "OK x y" from the pose location, e.g. "OK 120 45" for X =
    ''' 120 and Y = 45. The pose update runs outside the Try, so an exception there goes to
    ''' ftnER1_SerialCommand's handler.
    ''' </summary>
    Private Function ftnGetPosition(ByVal strParsedText() As String) As String
        Dim strReturnValue As String

        tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, _
                                        0.0! - 0.0! - 0.0!, _
                                        timeMoveCommandSent, _
                                        tbpStartingPose, _
                                        tbpTargetPoseGlobal, _
                                        strTypeOfMove, _
                                        True)

        strReturnValue = "OK " & tbpBotPose.Location.X.ToString & " " & tbpBotPose.Location.Y.ToString

        Try
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnGetPosition")
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Replies with the low three bits of the IO read (opcode 131, PilotSet.ReadIO) on axis 0, as a
    ''' number from 1 to 7. A reading of 0, disabled bumper switches, or an exception all give "7".
    ''' Example: a raw value of 13 masks to 5 and returns "5".
    ''' </summary>
    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String

        Dim strReturnValue As String = "7"

        Try
            Dim intBumper As Byte

            If boolEnableBumperSwitches_ER1 Then
                intBumper = ftnSendER1SerialCommand(6, 0, 131, 0, 0, 0, 0, 0, 0, 2) And 7
                If intBumper = 0 Then
                    strReturnValue = "7"
                Else
                    strReturnValue = intBumper.ToString
                End If
            End If
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnGetBumper")
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Stops both axes. It sends stop mode 208 (PilotSet.SetStopMode) with 1, then motor command
    ''' 119 (SetMotorCommand) with 0, each to axes 0 and 1. It then applies intPowerStopped and
    ''' Update and refreshes the pose. Replies "OK", or "" after an exception. The dispatcher
    ''' reaches this even while boolStop is set, and it does not change boolStop.
    ''' </summary>
    Private Function ftnStop(ByVal strParsedText() As String, ByVal strCommand As String) As String

        Dim strReturnValue As String = "OK"

        Try
            ftnSendER1SerialCommand(6, 0, 208, 0, 1, 0, 0, 0, 0, 0) 'Stop (208 with 1)
            ftnSendER1SerialCommand(6, 1, 208, 0, 1, 0, 0, 0, 0, 0) 'Stop (208 with 1)
            ftnSendER1SerialCommand(6, 1, 119, 0, 0, 0, 0, 0, 0, 0) 'Stop (119 with 0)
            ftnSendER1SerialCommand(6, 0, 119, 0, 0, 0, 0, 0, 0, 0) 'Stop (119 with 0)

            Call subSetPower(intPowerStopped * 32768 / 100)
            subUpdateAll()

            tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, _
                                            0.0! - 0.0! - 0.0!, _
                                            timeMoveCommandSent, _
                                            tbpStartingPose, _
                                            tbpTargetPoseGlobal, _
                                            strTypeOfMove, _
                                            False)


        Catch ex As Exception
            strReturnValue = ""
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnStop")
        End Try

        Return strReturnValue
    End Function

    ''' <summary>
    ''' Reads analog channel 7 on axis 1 (opcode 239, PilotSet.ReadAnalog) and scales the reading to
    ''' volts. The result is stored in sngBotBatteryVoltage and strStatusBotVoltage, and the status
    ''' text is the reply. Example: a reading of 30000 gives 30000 / 65536 × 16.4 ≈ 7.51, shown as
    ''' "Bot: 7.5V". It also refreshes the laptop battery percent and the form's text; an exception
    ''' gives "".
    ''' </summary>
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String

        Dim strReturnValue As String

        Try

            sngBotBatteryVoltage = Val(ftnSendER1SerialCommand(6, 1, 239, 0, 7, 0, 0, 0, 0, 2)) / 65536 * 16.4
            strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"

            ' Laptop always runs at about 19.55V
            ' Kobuki or kangaroo output varies from 12.4 to 16, depending on charge.
            ' ER1 varies from about 7.5 (at about 6.5V) to about 7.9V if it was disconnected and held in hand.  If it was 
            '   running at the time, it goes up quickly, then leaves it at about 7.5V.  Adding two 1.5AA batteries added 0.1V (7.6V).
            '   So, total output to laptop is about 8 volts, and the average charge on the bot is about 7.5V (feeding the two
            '   AA batteries.
            If sngBotBatteryVoltage = 0.0 Then
                strStatusBotVoltage = "   ??   "
                ' A zero reading replaces the status with "   ??   " and speaks a warning by
                ' calling the dispatcher recursively with a play command, which is dispatched even
                ' in simulation.
                ftnER1_SerialCommand("play phrase 'No power'")
            End If
            strReturnValue = strStatusBotVoltage

            ' BatteryLifePercent is a fraction from 0 to 1, so 0.874 × 100 truncates to 87.
            sngLaptopBatteryPercent = Int(SystemInformation.PowerStatus.BatteryLifePercent * 100)
            My.Forms.TorreRioClass.subUpdateAllText(tbpBotPose) 'in case battery changes close to shut off

        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnGetBattery " & ex.ToString)
            strReturnValue = ""
        End Try

        Return strReturnValue
    End Function

    ''' <summary>
    ''' Reads the analog channels listed from the third word on. Channels 0 to 7 are read on axis 0,
    ''' and 8 and up on axis 1 as channel minus 8. "input analog 3 10" reads axis 0 channel 3 and
    ''' axis 1 channel 2, and replies "OK  v1 v2" with two spaces, because the seed already ends in
    ''' a space. With no channel words the reply is "OK ".
    ''' </summary>
    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String 'only works if fastlight sensor has white paper

        Dim strReturnValue As String = "OK "
        Dim byteAddr As Byte
        Dim i As Integer

        Try
            For i = 2 To UBound(strParsedText)
                ' Val of a non-number is 0, so that word reads channel 0. A value below 0 or above
                ' 255 does not fit a Byte and raises an exception, and the readings gathered so
                ' far are returned.
                byteAddr = Val(strParsedText(i))
                If byteAddr < 8 Then
                    strReturnValue = strReturnValue & " " & ftnSendER1SerialCommand(6, 0, 239, 0, byteAddr, 0, 0, 0, 0, 2).ToString
                Else
                    strReturnValue = strReturnValue & " " & ftnSendER1SerialCommand(6, 1, 239, 0, byteAddr - 8, 0, 0, 0, 0, 2).ToString
                End If
            Next

        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnGetAnalog")
        End Try

        Return strReturnValue
    End Function

    ''' <summary>
    ''' Hands the whole command, including the leading "play" word, to subSpeak; replies "OK", or ""
    ''' if subSpeak throws.
    ''' </summary>
    Private Function ftnSpeak(ByVal strCommand As String) As String

        Dim strReturnValue As String
        Try
            strReturnValue = "OK"

            subSpeak(strCommand)

        Catch ex As Exception
            strReturnValue = ""
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnSpeak")
        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Resets axis 0 then axis 1 with the same profile; 0 is PLProfile.Trapezoidal, the value every
    ''' call in this file passes.
    ''' </summary>
    Public Sub subResetWheels(ByRef byteProfile As Byte) 'byteProfile = 0 is trapezoidal.
        Try
            subResetWheel(0, byteProfile)
            subResetWheel(1, byteProfile)
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in subResetWheels " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' The opcodes sent match PilotSet: Reset 57, SetLimitSwitchMode 128, SetProfileMode 160,
    ''' SetSampleTime 56, SetAcceleration 144, SetDeceleration 145, SetJerk 19, then Update 26.
    ''' Reset goes first so it does not clear the settings that follow, and Update is sent after
    ''' them all.
    ''' </summary>
    Public Sub subResetWheel(ByRef byteWheel As Byte, ByRef byteProfile As Byte) 'byteProfile = 0 is trapezoidal.
        ' From user's manual, p. 25, "ResetWheel.vb"
        '   1. Disables the motor drive
        '   2. Clears the active commands on the DSP
        '   3. Reset the axis status bits in the DSP.
        '   4. Clears any errors
        '   5. Sets the axis number to be processed by the DSP.
        Try
            Dim intAcceleration As Integer

            Call ftnSendER1SerialCommand(4, byteWheel, 57, 0, 0, 0, 0, 0, 0, 0) 'Reset (57)
            Call ftnSendER1SerialCommand(6, byteWheel, 128, 0, 0, 0, 0, 0, 0, 0) 'Avoids oscillations and over shooting. From page 40 user's manual
            Call ftnSendER1SerialCommand(6, byteWheel, 160, 0, byteProfile, 0, 0, 0, 0, 0) 'Profile mode (0 = trapezoidal, 1 = contouring, 2 = s curve)
            ' &HCC is 204, the same as ER1Default.Cycle, sent as a high byte of 0 and a low byte
            ' of 204.
            Call ftnSendER1SerialCommand(6, byteWheel, 56, ftnHiByte(&HCC), ftnLoByte(&HCC), 0, 0, 0, 0, 0) 'Set program cycle time in ms.

            ' Vikings uses max, ER1 Kangaroo uses max/2
            intAcceleration = 245
            'SetAccelerationDeceleration
            If strTypeOfMove = "Turn" Then
                ' The base 245 (ER1Default.Acceleration) is scaled by the shared accelerations, so
                ' strTypeOfMove must be set for the coming move before this runs. Example:
                ' sngBotAngularAcceleration = 100 gives 245 × 0.5 = 122.5, stored as 122 because
                ' VB rounds halves to even; sngBotLinearAcceleration = 100 leaves 245.
                intAcceleration = intAcceleration * (sngBotAngularAcceleration / 200)
            Else
                intAcceleration = intAcceleration * (sngBotLinearAcceleration / 100)
            End If
            ' 32-bit values go out most significant byte first: the high word's high and low
            ' bytes, then the low word's. 245 is sent as 0, 0, 0, 245, and the same value is used
            ' for deceleration.
            Call ftnSendER1SerialCommand(8, byteWheel, 144, ftnHiByte(ftnHiWord(intAcceleration)), ftnLoByte(ftnHiWord(intAcceleration)), ftnHiByte(ftnLoWord(intAcceleration)), ftnLoByte(ftnLoWord(intAcceleration)), 0, 0, 0) 'Set acceleration
            Call ftnSendER1SerialCommand(8, byteWheel, 145, ftnHiByte(ftnHiWord(intAcceleration)), ftnLoByte(ftnHiWord(intAcceleration)), ftnHiByte(ftnLoWord(intAcceleration)), ftnLoByte(ftnLoWord(intAcceleration)), 0, 0, 0) 'Set deceleration

            Call ftnSendER1SerialCommand(8, byteWheel, 19, &H3, &H29, &HA, &HBB, 0, 0, 0) 'Set Jerk (Can be used to avoid oscillations and over shooting. From page 40 user's manual)

            Call ftnSendER1SerialCommand(4, byteWheel, 26, 0, 0, 0, 0, 0, 0, 0) 'Update

        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in subResetWheel " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Loads one relative move on both axes and starts it. The right steps come first in the
    ''' parameter list, but intStepsL goes to axis 0 and intStepsR to axis 1; intSpeedL and
    ''' intSpeedR go to axes 0 and 1 through subSetWheelVelocity. The order is motion-complete mode,
    ''' event-status reset, relative positions, moving power, velocities, then Update.
    ''' </summary>
    Public Sub subMoveCommand(ByVal intStepsR As Integer, ByVal intStepsL As Integer, ByVal intSpeedL As Integer, ByVal intSpeedR As Integer)

        Try

            ' Mode value 0 is PLMotionCompleteMode.Commanded.
            ftnSendER1SerialCommand(6, 0, 235, 0, 0, 0, 0, 0, 0, 0) 'Motion complete mode 235
            ftnSendER1SerialCommand(6, 1, 235, 0, 0, 0, 0, 0, 0, 0) 'Motion complete mode 235


            ' The event status is reset on both axes before the new positions are loaded, because
            ' ftnIsMoving polls bit 0 of this same status to decide when the move ends.
            Call ftnSendER1SerialCommand(6, 0, 52, 255, 254, 0, 0, 0, 0, 0) 'Reset event status
            Call ftnSendER1SerialCommand(6, 1, 52, 255, 254, 0, 0, 0, 0, 0) 'Reset event status

            Call ftnSendER1SerialCommand(8, 0, 16, ftnHiByte(ftnHiWord(intStepsL)), ftnLoByte(ftnHiWord(intStepsL)), ftnHiByte(ftnLoWord(intStepsL)), ftnLoByte(ftnLoWord(intStepsL)), 0, 0, 0) 'Set relative postion 16
            Call ftnSendER1SerialCommand(8, 1, 16, ftnHiByte(ftnHiWord(intStepsR)), ftnLoByte(ftnHiWord(intStepsR)), ftnHiByte(ftnLoWord(intStepsR)), ftnLoByte(ftnLoWord(intStepsR)), 0, 0, 0) 'Set relative postion 16

            ' Moving power uses the same percent-to-32768 scaling as stopped power; 80 gives
            ' 26214.
            Call subSetPower(intPowerMoving * 32768 / 100)
            subSetWheelVelocity(intSpeedL, intSpeedR)


            subUpdateAll()
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in subMoveCommand " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes velocity opcode 17 (PilotSet.SetVelocity) to axis 0 with intSpeedL and to axis 1 with
    ''' intSpeedR, each as four bytes, most significant first.
    ''' </summary>
    Public Sub subSetWheelVelocity(ByRef intSpeedL As UInt32, ByRef intSpeedR As UInt32)
        Try
            ' page 34 of user's manual: 18; page 94: 17.
            ftnSendER1SerialCommand(8, 0, 17, ftnHiByte(ftnHiWord(intSpeedL)), ftnLoByte(ftnHiWord(intSpeedL)), ftnHiByte(ftnLoWord(intSpeedL)), ftnLoByte(ftnLoWord(intSpeedL)), 0, 0, 0) 'Velocity Moving 
            ftnSendER1SerialCommand(8, 1, 17, ftnHiByte(ftnHiWord(intSpeedR)), ftnLoByte(ftnHiWord(intSpeedR)), ftnHiByte(ftnLoWord(intSpeedR)), ftnLoByte(ftnLoWord(intSpeedR)), 0, 0, 0) 'Velocity Moving
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in subSetWheelVelocity " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sends motor command 119 (PilotSet.SetMotorCommand) with the 16-bit power to axis 1 then axis
    ''' 0; callers follow it with subUpdateAll, which the PilotSet note says applies the set power.
    ''' </summary>
    Public Sub subSetPower(ByVal intPower As UInt16)
        Try
            ftnSendER1SerialCommand(6, 1, 119, ftnHiByte(intPower), ftnLoByte(intPower), 0, 0, 0, 0, 0)
            ftnSendER1SerialCommand(6, 0, 119, ftnHiByte(intPower), ftnLoByte(intPower), 0, 0, 0, 0, 0)
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in subSetPower " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sends Update (26) to axis 1 then axis 0; ftnMoveCommand, ftnStop and subMoveCommand call it
    ''' after their writes so those take effect.
    ''' </summary>
    Public Sub subUpdateAll()
        Try
            ftnSendER1SerialCommand(4, 1, 26, 0, 0, 0, 0, 0, 0, 0) 'Update 26
            ftnSendER1SerialCommand(4, 0, 26, 0, 0, 0, 0, 0, 0, 0) 'Update 26
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in subUpdateAll " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the controller time (opcode 62, PilotSet.GetTime) from one axis; returns 0 if the read
    ''' throws, since uintTime starts at 0.
    ''' </summary>
    Public Function ftnGetTime(ByVal byteWheel As Byte) As UInt32
        Dim uintTime As UInt32

        Try
            uintTime = ftnSendER1SerialCommand(4, byteWheel, 62, 0, 0, 0, 0, 0, 0, 4)
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnGetTime " & ex.ToString)
        End Try

        Return uintTime
    End Function

    ''' <summary>
    ''' Reports motion while either axis has bit 0 of its event status (opcode 49,
    ''' PilotSet.GetEventStatus) clear: bits 0 and 1 give True, and 1 and 1 give False. If a read
    ''' throws, the function returns its default False, which ends ftnMoveCommand's loop.
    ''' </summary>
    Public Function ftnIsMoving() As Boolean
        Dim byteFlags0 As Byte
        Dim byteFlags1 As Byte

        Try
            byteFlags0 = ftnSendER1SerialCommand(4, 0, 49, 0, 0, 0, 0, 0, 0, 2) And 1 'Get event status flags.
            byteFlags1 = ftnSendER1SerialCommand(4, 1, 49, 0, 0, 0, 0, 0, 0, 2) And 1 'Get event status flags.
            ftnIsMoving = (byteFlags0 = 0 Or byteFlags1 = 0)
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnIsMoving " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Converts centimetres to encoder steps at 52000 steps per 31.3 cm, so 10 cm gives about 16613
    ''' steps. The result stays Single, and callers round it when they store it into an Integer.
    ''' </summary>
    Public Function ftnCmsToSteps(ByVal sngCms As Single) As Single
        Dim sngReturnValue As Single

        Try
            sngReturnValue = sngCms * 52000 / 31.3
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnCmsToSteps " & ex.ToString)
        End Try

        Return sngReturnValue

    End Function

    ''' <summary>
    ''' Inverse of ftnCmsToSteps: 52000 steps give 31.3 cm, and 16613 steps give about 10 cm.
    ''' </summary>
    Public Function ftnStepsToCms(ByVal intSteps As Integer) As Single
        Dim sngReturnValue As Single

        Try
            sngReturnValue = intSteps * 31.3 / 52000
        Catch ex As Exception
            My.Forms.frmDebug.subWriteLogs(System.Drawing.Color.Red, " EXCEPTION in ftnCmsToSteps " & ex.ToString)
        End Try

        Return sngReturnValue

    End Function

    ''' <summary>
    ''' Keeps bits 0-7, so &amp;H1234 gives &amp;H34.
    ''' </summary>
    Public Function ftnLoByte(ByRef intValue As UInt16) As Byte
        ' Returns the low byte of an integer
        Dim byteReturnValue As Byte
        byteReturnValue = intValue And &HFF
        Return byteReturnValue
    End Function

    ''' <summary>
    ''' Shifts out the low byte, so &amp;H1234 gives &amp;H12.
    ''' </summary>
    Public Function ftnHiByte(ByRef intValue As UInt16) As Byte
        Dim byteReturnValue As Byte
        ' Returns the high byte of an integer
        byteReturnValue = ((intValue >> 8) And &HFF)
        Return byteReturnValue
    End Function

    ''' <summary>
    ''' Keeps the low 16 bits, so &amp;H12345678 gives &amp;H5678.
    ''' </summary>
    Public Function ftnLoWord(ByRef intValue As UInt32) As UInt16
        ' Returns the low word of an integer
        Dim intReturnValue As UInt16
        intReturnValue = intValue And &HFFFF
        Return intReturnValue
    End Function

    ''' <summary>
    ''' &amp;H12345678 gives &amp;H1234; together with ftnHiByte and ftnLoByte this splits 32-bit
    ''' values into the four bytes sent to the controller.
    ''' </summary>
    Public Function ftnHiWord(ByRef intValue As UInt32) As UInt16
        Dim intReturnValue As UInt16
        ' Returns the high word of an integer
        intReturnValue = ((intValue >> 16) And &HFFFF)
        Return intReturnValue
    End Function

    ''' <summary>
    ''' Default acceleration, deceleration and cycle values; subResetWheel uses the same numbers as
    ''' literals (245 and &amp;HCC).
    ''' </summary>
    Public Class ER1Default
        Public Const Acceleration As Integer = 245
        Public Const Deceleration As Integer = 245
        Public Const Cycle As Int16 = 204
    End Class
    ''' <summary>
    ''' Holds the 52000 and 31.3 that ftnCmsToSteps and ftnStepsToCms use as literals.
    ''' </summary>
    Public Class ER1Metrics
        Public Const CountsPerRev As Integer = 52000
        Public Const WheelPer As Double = 31.3
    End Class
    ''' <summary>
    ''' Profile codes for subResetWheel's byteProfile argument, which is sent with opcode 160.
    ''' </summary>
    Public Class PLProfile
        ' ProfileModeSet Options
        ' 0 for trapezoidal
        ' 1 for contouring
        ' 2 for s-curves
        Public Const Trapezoidal As Byte = 0
        Public Const Contouring As Byte = 1
        Public Const SCurve As Byte = 2
    End Class
    ''' <summary>
    ''' Values for the motion-complete mode sent with opcode 235; subMoveCommand sends 0.
    ''' </summary>
    Public Class PLMotionCompleteMode
        ' MotionCompleteModeCode
        ' 0 for commanded
        ' 1 for actual
        Public Const Commanded As Int16 = 0
        Public Const Actual As Int16 = 1
    End Class

    ''' <summary>
    ''' Opcode numbers for the controller's commands; the calls in this module pass the same numbers
    ''' directly as the third argument of ftnSendER1SerialCommand, for example 57 for Reset and 26
    ''' for Update.
    ''' </summary>
    Public Class PilotSet

        ' http://www.trossenrobotics.com/productdocs/attachments/kangarooUserManual.pdf
        ' Below are the valid channel labels...all or some could be used in a class...


        ' NoOperationCode (0x00)
        Public Const ClearInterrupt As Byte = 172
        Public Const AdjustActualPostion As Byte = 245
        Public Const ClearPositionError As Byte = 71
        Public Const GetActivityStatus As Byte = 166 ' In latest instruction set (8-10-2019) p.41
        Public Const GetActualVelocity As Byte = 173 ' In latest instruction set (8-10-2019) p.41
        Public Const GetCaptureValue As Byte = 54
        Public Const GetChecksum As Byte = 248
        Public Const GetCommandedAcceleration As Byte = 167 ' In latest instruction set (8-10-2019) p.41
        Public Const GetCommandedPostion As Byte = 29
        Public Const GetCommandedVelocity As Byte = 30
        Public Const GetCurrentMotorCommand As Byte = 58
        Public Const GetDerivative As Byte = 155
        Public Const GetEventStatus As Byte = 49
        Public Const GetHostIOError As Byte = 165
        Public Const GetIntegral As Byte = 154
        Public Const GetInterruptAxis As Byte = 225
        Public Const GetPhaseCommand As Byte = 234
        Public Const GetPositionError As Byte = 153
        Public Const GetSignalStatus As Byte = 164
        Public Const GetTime As Byte = 62 ' page 17 - In latest instruction set (8-10-2019) p.45
        Public Const GetTraceCount As Byte = 187
        Public Const GetTraceStatus As Byte = 186
        Public Const GetVersion As Byte = 143
        Public Const InitializPhase As Byte = 122
        Public Const NoOperation As Byte = 0
        Public Const ReadAnalog As Byte = 239
        Public Const ReadBuffer As Byte = 201
        Public Const ReadIO As Byte = 131
        Public Const Reset As Byte = 57
        Public Const ResetEventStatus As Byte = 52
        Public Const SetAcceleration As Byte = 144
        Public Const GetAcceleration As Byte = 76 ' In latest instruction set (8-10-2019) p.41
        Public Const SetActualPostion As Byte = 77
        Public Const GetActualPostion As Integer = 55
        Public Const SetActualPostionUnits As Byte = 190
        Public Const GetActualPostionUnits As Byte = 191
        Public Const SetAutoStopMode As Byte = 210
        Public Const GetAutoStopMode As Byte = 211
        Public Const SetAxisMode As Byte = 135
        Public Const GetAxisMode As Byte = 136
        Public Const SetAxisOutSource As Byte = 237
        Public Const GetAxisOutSource As Byte = 238
        Public Const SetBreakpoint As Byte = 212
        Public Const GetBreakpoint As Byte = 213
        Public Const SetBreakpointValue As Byte = 214
        Public Const GetBreakpointValue As Byte = 215
        Public Const SetBufferFunction As Byte = 202
        Public Const GetBufferFunction As Byte = 203
        Public Const SetbufferLength As Byte = 194
        Public Const GetBufferLength As Byte = 195
        Public Const SetBufferReadIndex As Byte = 198
        Public Const GetBufferReadIndex As Byte = 199
        Public Const SetBufferStart As Byte = 192
        Public Const GetBufferStart As Byte = 193
        Public Const SetBufferWriteIndex As Byte = 196
        Public Const GetBufferWriteIndex As Byte = 197
        Public Const SetCaptureSource As Byte = 216
        Public Const GetCaptureSource As Byte = 217
        Public Const SetCommutationMode As Byte = 226
        Public Const GetCommutationMode As Byte = 227
        Public Const SetDeceleration As Byte = 145
        Public Const GetDeceleration As Byte = 146
        Public Const SetDerivativeTime As Byte = 156
        Public Const GetDerivativeTime As Byte = 157
        Public Const SetDiagnosticPortMode As Byte = 137
        Public Const GetDiagnosticPortMode As Byte = 138
        Public Const SetEncoderModulus As Byte = 141
        Public Const GetEncoderModulus As Byte = 142
        Public Const SetEncoderSource As Byte = 218
        Public Const GetEncoderSource As Byte = 219
        Public Const SetEncoderToStepRatio As Byte = 222
        Public Const GetEncoderToStepRatio As Byte = 223
        Public Const SetIntegrationLimit As Byte = 149
        Public Const GetIntegrationLimit As Byte = 150
        Public Const SetInterruptMask As Byte = 47
        Public Const GetInterruptMask As Byte = 86
        Public Const SetJerk As Byte = 19 ' In latest instruction set (8-10-2019) p.41
        Public Const GetJerk As Byte = 88 ' In latest instruction set (8-10-2019) p.41
        Public Const SetKaff As Byte = 147
        Public Const GetKaff As Byte = 148
        Public Const SetKd As Byte = 39
        Public Const GetKd As Byte = 82
        Public Const SetKi As Byte = 38
        Public Const GetKi As Byte = 81
        Public Const SetKout As Byte = 158
        Public Const GetKout As Byte = 159
        Public Const SetKp As Byte = 37
        Public Const GetKp As Byte = 80
        Public Const SetKvff As Byte = 43
        Public Const GetKvff As Byte = 84
        Public Const SetLimitSwitchMode As Byte = 128
        Public Const GetLimitSwitchMode As Byte = 129
        Public Const SetMotionCompleteMode As Byte = 235
        Public Const GetMotionCompleteMode As Byte = 236
        Public Const SetMotorBias As Byte = 15
        Public Const GetMotorBias As Byte = 45
        Public Const SetMotorCommand As Byte = 119
        Public Const GetMotorCommand As Byte = 105
        Public Const SetMotorLimit As Byte = 6
        Public Const GetMotorLimit As Byte = 7
        Public Const SetMotorMode As Byte = 220
        Public Const GetMotorMode As Byte = 221
        Public Const SetNumberPhases As Byte = 133
        Public Const GetNumberPhases As Byte = 134
        Public Const SetOutputMode As Byte = 224
        Public Const GetOutputMode As Byte = 110
        Public Const SetPhaseAngle As Byte = 132
        Public Const GetPhaseAngle As Byte = 44
        Public Const SetPhaseCorrectionMode As Byte = 232
        Public Const GetPhaseCorrectionMode As Byte = 233
        Public Const SetPhaseCounts As Byte = 117
        Public Const GetPhaseCounts As Byte = 125
        Public Const SetPhaseInitializeMode As Byte = 228
        Public Const GetPhaseInitializeMode As Byte = 229
        Public Const SetPhaseInitializeTime As Byte = 114
        Public Const GetPhaseInitializeTime As Byte = 124
        Public Const SetPhaseOffset As Byte = 118
        Public Const GetPhaseOffset As Byte = 123
        Public Const SetPhasePrescale As Byte = 230
        Public Const GetPhasePrescale As Byte = 231
        Public Const SetPosition As Byte = 16 ' page 34 of user's manual: 18; page 94: 17.
        Public Const GetPosition As Byte = 74
        Public Const SetPostionErrorLimit As Byte = 151
        Public Const GetPostionErrorLimit As Byte = 152
        Public Const SetProfileMode As Byte = 160

        ' ProfileModeCode
        ' 0 for trapezoidal
        ' 1 for contouring
        ' 2 for s-curves
        Public Const GetProfileMode As Byte = 161

        Public Const SetSampleTime As Byte = 56 'from 17 to 56 (page 94)
        Public Const GetSampleTime As Byte = 97
        Public Const SetSerialPortMode As Byte = 139
        Public Const GetSerialPortMode As Byte = 140
        Public Const SetSettleTime As Byte = 170
        Public Const GetSettleTime As Byte = 171
        Public Const SetSettleWindow As Byte = 188
        Public Const GetSettleWindow As Byte = 189

        Public Const SetSignalSense As Byte = 162
        Public Const GetSignalSense As Byte = 163

        Public Const SetStartMode As Byte = 204
        Public Const GetStartMode As Byte = 205
        Public Const SetStartVelocity As Byte = 106
        Public Const GetStartVelocity As Byte = 107
        Public Const SetStopMode As Byte = 208
        Public Const GetStopMode As Byte = 209
        Public Const SetSynchronizationMode As Byte = 242
        Public Const GetSynchronizationMode As Byte = 243
        Public Const SetTraceMode As Byte = 176
        Public Const GetTraceMode As Byte = 177
        Public Const SetTracePeriod As Byte = 184
        Public Const GetTracePeriod As Byte = 185
        Public Const SetTraceStart As Byte = 178
        Public Const GetTraceStart As Byte = 179
        Public Const SetTraceStop As Byte = 180
        Public Const GetTraceStop As Byte = 181
        Public Const SetTraceVariable As Byte = 182
        Public Const GetTraceVariable As Byte = 183
        Public Const SetTrackingWindow As Byte = 168
        Public Const GetTrackingWindow As Byte = 169
        Public Const SetVelocity As Byte = 17
        Public Const GetVelocity As Byte = 75
        Public Const Update As Byte = 26 ' Update (26) sets power to previously set.
        Public Const WriteBuffer As Byte = 200
        Public Const WriteIO As Byte = 130
        ' End of official functions.
    End Class
End Module
End Namespace
