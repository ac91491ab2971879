Option Strict Off
Option Explicit On
Imports System.Threading
'----------------------------------------------------------------------------------------------------------
' Code for the  TorreRio Drive Controls
'----------------------------------------------------------------------------------------------------------

Namespace TorreRio
''' <summary>
''' Drives two Tic stepper drivers by launching ticcmd.exe once per command. Every move goes through
''' subMoveCommand, and every Tic call goes through ftnTicCmd or subTicCmd.
''' </summary>
Module modIF_GBot825
    '===== declaration of module level constants ======
    Private Const constTurnFudgeFactor As Single = 20
    ''' <summary>
    ''' Taken off forward odometry. It matches the extra 1 added in ftnMoveFwd.
    ''' </summary>
    Private Const constER1FwdHysterises As Integer = 1
    Private Const constER1TurnHysterises As Single = 0.5
    ''' <summary>
    ''' Passed to the drivers as --step-mode in subResetTic.
    ''' </summary>
    Private Const constMicroSteps As Integer = 8
    ''' <summary>
    ''' Multiplied by the power setting to give --current, capped at 1500. Example: power 50 gives
    ''' 900.
    ''' </summary>
    Private Const constCurrent As Integer = 18
    ''' <summary>
    ''' Scale factor for ftnCmsToSteps and ftnStepsToCms: 1 cm is about 214 steps.
    ''' </summary>
    Private Const constCmToSteps As Double = 213.90424351550735

    '===== declaration of module level variables ======
    Private intStepOffsetL As Integer = 0
    ''' <summary>
    ''' Driver positions read when a move was updated mid-motion. They are subtracted in odometry
    ''' and zeroed whenever the drivers' positions are reset.
    ''' </summary>
    Private intStepOffsetR As Integer = 0

    Private boolMoveCommandBusy As Boolean = False              ' True when a Lookandmove command is being processed
    Private boolTicCmdBusy As Boolean = False                   ' True when a ticcmd command is being processed
    ''' <summary>
    ''' One-shot retry guard for ftnReadParameter. It is reset after a status that parses.
    ''' </summary>
    Private boolRetried As Boolean = False


    '============================================================================================================
    Public Sub subTest()
        '  Test routines

        Dim i As Integer
        Dim strTicCmd As String
        boolStop = False

        ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned,
                       True, sngBotLinearVelocityPlanned)

        ' Sends 1000 halt commands to the left driver, then logs the elapsed time, to measure
        ' ticcmd throughput.
        For i = 1 To 1000
            strTicCmd = " -d " & strGBot825SNL & "  --halt-and-set-position 0  "
            ftnTicCmd(strTicCmd, False)
        Next i
        subStop(0)
        frmDebug.subWriteLogs(" subTest:  " & ftnElapsedTimeS)
    End Sub

    '============================================================================================================
    Public Function ftnGBotComsConfig() As Boolean
        ' Detect the Serial Number (SN) of the Pololu 825 drivers for motors L and R
        Dim strList As String, strParsedList() As String
        Dim strTicCmd As String

        Try
            '----- Get the serial numbers for all connected Tic drivers
            strTicCmd = " --list  "
            strList = ftnTicCmd(strTicCmd, True)
            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strList =  " & vbCrLf & strList)
            ' Line breaks become commas and spaces are removed. Every field of every listed driver
            ' then becomes one comma-separated entry.
            strList = Replace(strList, vbCrLf, ",")
            strList = Replace(strList, " ", "")
            strList = Replace(strList, ",", " , ")
            strParsedList = strList.Split(",")

            '----- Assign Tic drivers to motor L and R  using their serial number
            ftnGBotComsConfig = (InStr(strList, "TicT825Stepper") <> 0 And strParsedList.Length >= 3)
            ' Needs the Tic T825 name in the list output and at least three fields. Otherwise no
            ' serial numbers are assigned.
            If ftnGBotComsConfig Then
                ' Indexes 0 and 2 assume each listed driver gives two fields: its serial number
                ' and its name.
                strGBot825SNL = strParsedList(0)
                strGBot825SNR = strParsedList(2)
                ' Unless boolSwapWheels is set, the driver with the lower numeric serial number is
                ' assigned to the left wheel.
                If Val(strGBot825SNL) > Val(strGBot825SNR) And boolSwapWheels = False Then Call subSwapPololuDrivers()
                Call subResetTic(intPowerMoving)
            End If

            If boolDebugGBotIF Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strParsedList.Length = " & strParsedList.Length)
                For i As Integer = 0 To strParsedList.Length - 1
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strParsedList(i) = " & strParsedList(i))
                Next i
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strGBot825SNL = " & strGBot825SNL)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strGBot825SNR = " & strGBot825SNR)
            End If

        Catch ex As Exception
            ftnGBotComsConfig = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnGBotComsConfig :  " & ex.ToString)
        End Try
    End Function

    '============================================================================================================
    Public Sub subSwapPololuDrivers()
        ' Swap the SN of the Pololu drivers
        Dim strTemp As String
        strTemp = strGBot825SNL
        strGBot825SNL = strGBot825SNR
        strGBot825SNR = strTemp
    End Sub

    '============================================================================================================
    Public Function ftnGBot_Command(ByRef strCommand As String) As String
        'Command the robot to cause  the robot to move, etc .......
        ftnGBot_Command = ""
        Dim strParsedText() As String      ' Individual words of the command

        If boolDebugGBotIF Then
            frmDebug.subWriteLogs(" }}}}}}}}}}==== ")
            frmDebug.subWriteLogs(" }}}}}}}}}}====     Sent to Bot:    " & strCommand)
        End If


        '-----------------------------------------------------------------------
        ' Parse the command in individual words
        strParsedText = strCommand.Split(" ")

        ' During shutdown or simulated movement nothing is sent and "" is returned.
        If boolShutDown Then Exit Function
        If boolSimulatedMovement Then Exit Function

        '----- Command GBot to execute the Move
        Select Case strParsedText(0)
            Case "move"
                ' Move commands are ignored while boolStop is set.
                If Not boolStop Then ftnGBot_Command = ftnMoveCommand(strParsedText, strCommand)

            Case "battery"
                ftnGBot_Command = ftnGetBattery(strParsedText, strCommand)

            Case "pose"
                ftnGBot_Command = ftnGetPoseFromOdometryTop()

            Case "moving"
                ftnGBot_Command = ftnMoving()

            Case "stop"
                ' "stop" needs a second word, the power level to hold after stopping.
                subStop(Val(strParsedText(1)))

            ' Any other command word is passed to ticcmd as is, and its output is returned.
            Case Else
                ' Pass all other commands to the robot, unchanged
                ftnGBot_Command = ftnTicCmd(strCommand, True)
        End Select

    End Function
    '=======================================================================================================
    Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String
        ftnMoveCommand = "OK"

        frmDebug.subWriteLogs(ftnElapsedTimeS() & " **********************  ftnMoveCommand: " & strCommand)


        Dim boolMovingPrevious As Boolean = tmiMoveInfo.boolBotIsMoving

        '----- Initiate the Move and Update the tmiMoveInfo  structure
        If tomTypeOfMovePlanned = TypeOfMove.TURN Then
            ' The kind of move comes from tomTypeOfMovePlanned, not from the command text. The
            ' second word of the command supplies the angle or distance.
            ftnMoveTurn(strParsedText)
        ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Then
            ftnMoveFwd(strParsedText)
        ElseIf tomTypeOfMovePlanned = TypeOfMove.CURVE Then
            ftnMoveCurved()
        End If
    End Function

    '=======================================================================================================
    Public Function ftnMoveTurn(ByRef strParsedText() As String) As String
        ftnMoveTurn = "OK"
        Dim sngTurnAngle As Single

        '----- Retrieve the turn angle data and error check
        sngTurnAngle = Val(strParsedText(1))

        If sngTurnAngle > 0 Then
            ' Positive angles are enlarged by 0.5 degree plus 1/20 of the angle. Example: 90
            ' becomes 95. ftnHysterisesCorrectedAngle removes the same terms when reading back, so
            ' both must use constTurnFudgeFactor.
            sngTurnAngle = sngTurnAngle + (0.5F + sngTurnAngle / constTurnFudgeFactor)
        Else
            sngTurnAngle = sngTurnAngle - (0.5F - sngTurnAngle / constTurnFudgeFactor)
        End If
        '----- Convert turn angle to Steps and set the Target position pose
        Dim sngStepsPerDegree As Single                 ' nominal steps per full turn of the robot
        Dim intStepsL As Integer                        ' Number of steps for the turn
        Dim intVelocityL As Integer                     ' desired velocity in the turn
        Dim intAccelL As Integer                        ' desired acceleration in the turn
        ' This holds the steps one wheel covers in a full robot turn, the circumference pi × wheel
        ' separation. It is not a per-degree value, which is why the lines below divide by 360.
        sngStepsPerDegree = ftnCmsToSteps(CSng(Math.PI * sngBotWheelSeparation))

        intStepsL = -Math.Round(sngStepsPerDegree * sngTurnAngle / 360)
        ' Tic speed is given in 0.0001 steps/s, so 1,000 steps/s is sent as 10,000,000.
        intVelocityL = Math.Round(sngBotAngularVelocity * sngStepsPerDegree / 360 * 10000)
        ' Acceleration scales with velocity/100 and with the square of the acceleration/velocity
        ' ratio.
        intAccelL = Math.Round(intVelocityL / 100 * (sngBotAngularAcceleration / sngBotAngularVelocity) ^ 2)

        ' Both drivers get the same signed step count. Where a straight move sends opposite signs
        ' (see ftnMoveFwd), equal signs spin the robot in place.
        Call subMoveCommand(intStepsL, intStepsL, intVelocityL, intVelocityL,
                                               intAccelL, intAccelL, intPowerMoving)

    End Function

    '=======================================================================================================
    Public Function ftnMoveFwd(ByRef strParsedText() As String) As String
        ftnMoveFwd = "OK"
        Dim sngDistance As Single                           ' Distance to move

        '----- Retrieve the move data and error check
        sngDistance = Val(strParsedText(1))
        ' The extra inch is added only when starting from rest. ftnHysterisesCorrectedDistance
        ' takes constER1FwdHysterises (1) back off the odometry reading.
        If Not tmiMoveInfo.boolBotIsMoving Then
            If sngDistance > 0 Then
                sngDistance = sngDistance + 1
            Else
                sngDistance = sngDistance - 1
            End If
        End If


        '----- Convert distance to Steps 
        Dim intStepsL As Integer                        ' Number of steps for the turn
        Dim intVelocityL As Integer                     ' desired velocity in the turn
        Dim intAccelL As Integer                        ' desired acceleration in the turn

        intStepsL = ftnCmsToSteps(ftnInchesToCm(sngDistance))     ' Distance to travel in steps
        intVelocityL = ftnCmsToSteps(sngBotLinearVelocityPlanned * 10000)  ' Desired top velocity.  Tic requirement units are 0.0001 steps/sec 
        intAccelL = CInt(intVelocityL / 100 * (sngBotLinearAcceleration / sngBotLinearVelocityPlanned) ^ 2)

        Call subMoveCommand(-intStepsL, intStepsL, intVelocityL, intVelocityL,
                                               intAccelL, intAccelL, intPowerMoving)
    End Function

    '=======================================================================================================
    Public Function ftnMoveCurved() As String
        ftnMoveCurved = "OK"

        Dim sngRadius As Single                  ' Radius of path
        Dim sngTurnDirection As Single           ' Angle to turn
        Dim sngMovingDirection As Single         ' Angle of turn
        Dim boolReverseDirection As Boolean      ' True if moving in reversed direction (forward = backward)
        Dim tmcBotLocation As typeMapCoordinate  ' Current location of the center of the robot
        Call subDeriveCurveVariables(tbpStartingPosePlanned, tbpTargetPosePlanned,
                                     sngRadius, boolReverseDirection, tmcBotLocation,
                                     sngTurnDirection, sngMovingDirection)
        ' Wheel separation is held in cm, so it is converted to inches here to match the radius
        ' and the ftnInchesToCm calls below.
        Dim sngWheelOffset As Single = ftnCmToInches(sngBotWheelSeparation) / 2
        Dim sngDistanceL As Single           ' Distance traveled by the left wheel
        Dim sngDistanceR As Single           ' Distance traveled by the right wheel
        Dim intStepsL As Integer             ' Left motor :  steps to turn
        Dim intStepsR As Integer             ' Right motor :  steps to turn
        Dim intVelocityL As Integer          ' Left motor :  Top velocity to use for move
        Dim intVelocityR As Integer          ' Right motor :  Top velocity to use for move
        Dim intAccelL As Integer             ' Left motor :  Acceleration to use
        Dim sngVelocityRL As Single          ' ratio of R wheel velocety to L wheel velocity

        intVelocityL = ftnCmsToSteps(sngBotLinearVelocityPlanned * 10000)      ' Desired top velocity.  Tic requirement units are 0.0001 steps/sec 
        intAccelL = CInt(intVelocityL / 100 * (sngBotLinearAcceleration / sngBotLinearVelocityPlanned) ^ 2)


        If boolReverseDirection Then
            ' Arc length is degrees × pi/180 × radius. Reversing swaps which wheel takes the outer
            ' radius.
            sngDistanceL = 0.01745329 * (sngRadius + sngWheelOffset) * sngTurnDirection 'rev  degrees X radians/360degrees
            sngDistanceR = 0.01745329 * (sngRadius - sngWheelOffset) * sngTurnDirection 'rev  degrees X radians/360degrees
        Else
            sngDistanceL = 0.01745329 * (sngRadius - sngWheelOffset) * sngTurnDirection 'rev  degrees X radians/360degrees
            sngDistanceR = 0.01745329 * (sngRadius + sngWheelOffset) * sngTurnDirection  'rev  degrees X radians/360degrees
        End If
        intStepsL = ftnCmsToSteps(ftnInchesToCm(sngDistanceL))      ' Distance to travel in steps
        intStepsR = ftnCmsToSteps(ftnInchesToCm(sngDistanceR))      ' Distance to travel in steps
        ' Each velocity is scaled by half the distance ratio, not the full ratio. Example: 20 in
        ' radius, 5 in wheel offset, 90 degrees gives L = 23.56 and R = 39.27. The ratio is then
        ' 0.8, so L runs at 0.8 V and R at 1.25 V.
        sngVelocityRL = (sngDistanceL / sngDistanceR - 1) / 2 + 1   ' nominal ratio to equalize L and R traveltime
        intVelocityR = CInt(intVelocityL / sngVelocityRL)
        intVelocityL = CInt(intVelocityL * sngVelocityRL)
        ' The first parameter of subMoveCommand is the right-motor step count and the second is
        ' the left. Forward motion is sent as opposite signs on the two drivers, so the right
        ' count is negated here and in ftnMoveFwd.
        Call subMoveCommand(-intStepsR, intStepsL, intVelocityL, intVelocityR,
                                               intAccelL, intAccelL, intPowerMoving)
    End Function

    '=======================================================================================================
    Private Sub subStop(ByVal intPowerStopped As Integer)
        ' Set the bot speed to 0
        Try
            Dim timeOut As Date = Now.AddMilliseconds(1000)      ' Time to exit the loop if not completed
            ' Waits up to 1 s for an ongoing move command to finish, then resets anyway. The flag
            ' is cleared even if the reset throws.
            Do While boolMoveCommandBusy And Now < timeOut
                System.Threading.Thread.Sleep(30)
            Loop

            boolMoveCommandBusy = True

            '----- Clear the speed and position parameters of both motors
            Call subResetTic(intPowerStopped)
            boolMoveCommandBusy = False
        Catch ex As Exception
            boolMoveCommandBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in subStop :  " & ex.ToString)
        End Try
    End Sub

    '=======================================================================================================
    Public Sub subMoveCommand(intStepsR As Integer, intStepsL As Integer, intVelocityL As Integer, intVelocityR As Integer,
                              ByRef intAccelL As Integer, ByRef intAccelR As Integer, ByRef intPower As Integer)
        ' Command the motors L and R to move by the given number of steps
        '----------   Stop the motors if  they are currently runnning -----
        Try
            Dim timeOut As Date = Now.AddMilliseconds(1000)      ' Time to exit the loop if not completed
            ' After 1 s the wait gives up and the move goes ahead even if the flag is still set.
            Do While boolMoveCommandBusy And Now < timeOut
                System.Threading.Thread.Sleep(30)
            Loop

            boolMoveCommandBusy = True
            Dim boolMovingPrevious As Boolean = tmiMoveInfo.boolBotIsMoving

            Call subRecalculateBotSpeeds()

            '----- Configure (or reconfigure) the pololu 825 controllers for motors L and R
            Dim ttp As ThreadPriority = Thread.CurrentThread.Priority      ' Save the thread priority, raise the priority
            ' Priority stays raised for the whole command burst so the two drivers receive their
            ' targets close together. It is restored before the wait loop.
            Thread.CurrentThread.Priority = ThreadPriority.Highest         ' Raise the thread priority


            If tmiMoveInfo.boolBotIsMoving Then
                Dim dtmStartL As Date = Now
                Dim dtmStartR As Date


                '-----Correct for offset (if the Bot is currently moving)  ----------------
                intStepOffsetL = CInt(Val(ftnReadParameter("Currentposition", True)))
                dtmStartR = Now
                intStepOffsetR = CInt(Val(ftnReadParameter("Currentposition", False)))
                ' The new target is added to the position the driver already reached. The steps
                ' covered while the status was being read are then subtracted, estimated as
                ' elapsed seconds times planned velocity.
                intStepsL = intStepsL + (intStepOffsetL - ftnCmsToSteps(Now.Subtract(dtmStartL).TotalSeconds * sngBotLinearVelocityPlanned))
                ' The left command is started on its own thread, and subTicCmd neither waits for
                ' ticcmd nor uses boolTicCmdBusy. This lets the right command follow with little
                ' delay.
                Dim thrtcL As New Threading.Thread(AddressOf subTicCmd)
                thrtcL.Start(" -d " & strGBot825SNL & "  --resume --max-accel " & intAccelL & " --max-decel 0 --current " & (Math.Min(intPowerMoving * constCurrent, 1500)).ToString & " --max-speed " & intVelocityL & " -p " & intStepsL)
                intStepsR = intStepsR + (intStepOffsetR - ftnCmsToSteps(Now.Subtract(dtmStartR).TotalSeconds * sngBotLinearVelocityPlanned))
                Call ftnTicCmd(" -d " & strGBot825SNR & "  --resume --max-accel " & intAccelR & " --max-decel 0 --current " & (Math.Min(intPowerMoving * constCurrent, 1500)).ToString & " --max-speed " & intVelocityR & " -p " & intStepsR, False)


            Else
                '-----No offset correction (if the Bot is currently not moving)  ----------------
                Dim thrtcL As New Threading.Thread(AddressOf subTicCmd)
                ' Zeroing each driver's position first makes the -p targets sent below relative to
                ' where the wheels stand now.
                Call ftnTicCmd(" -d " & strGBot825SNL & " --resume --halt-and-set-position 0 --current " & (Math.Min(intPowerMoving * constCurrent, 1500)).ToString & " --max-accel " & intAccelL & " --max-decel 0  --max-speed " & intVelocityL, False)
                Call subWait_ms(15)
                Call ftnTicCmd(" -d " & strGBot825SNR & " --resume --halt-and-set-position 0 --current " & (Math.Min(intPowerMoving * constCurrent, 1500)).ToString & " --max-accel " & intAccelR & " --max-decel 0  --max-speed " & intVelocityR, False)
                ' Offsets return to zero because both positions were just set to 0. Odometry then
                ' counts from the start of this move.
                intStepOffsetL = 0
                intStepOffsetR = 0
                thrtcL.Start(" -d " & strGBot825SNL & " -p " & intStepsL)
                Call ftnTicCmd(" -d " & strGBot825SNR & " -p " & intStepsR, False)
            End If
            '---- Prepare the tmiMoveInfo structure
            Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True, sngBotLinearVelocityPlanned)
            Thread.CurrentThread.Priority = ttp            ' Restore thread priority
            boolMoveCommandBusy = False
            tmiMoveInfo.boolMoveCommandInProgress = False

            ' Only the call that started the robot from rest blocks until motion ends. A call that
            ' updates a moving robot returns at once and leaves the wait to the first caller.
            If Not boolMovingPrevious Then

                '----- Wait until motion is completed (or a stop command is issued
                Do While tmiMoveInfo.boolBotIsMoving And Not boolShutDown And Not boolStop
                    Call subWait_ms(45)         'ok:  50, Borderline: 40
                Loop

                '----- Retore Max velocity if target velocity was changed in the tbpPose.vcr parameter
                sngBotLinearVelocityPlanned = sngBotLinearVelocityMax
                ' The planned velocity is set back to the maximum after each move from rest, so a
                ' per-move speed applies to one move only.
                Call subRecalculateBotSpeeds()
                tbpBotPose = ftnLocalizeUsingOdometry(tbpBotPose)
            End If


        Catch ex As Exception
            boolMoveCommandBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in subMoveCommand :  " & ex.ToString)
        End Try

    End Sub

    '============================================================================================================
    Public Sub subTicCmd(ByVal strArguments As String)
        ' Run the ticcmd.exe program with the arguments provided, without waiting for a result
        ' Can be run in it's own thread - don't return anything or call Debug messages
        Dim psiTic_L As New System.Diagnostics.ProcessStartInfo("ticcmd.exe", strArguments)
        psiTic_L.WindowStyle = ProcessWindowStyle.Hidden
        psiTic_L.CreateNoWindow = True
        Dim procTic_L As New System.Diagnostics.Process
        procTic_L.StartInfo = psiTic_L
        procTic_L.Start()
    End Sub

    '============================================================================================================
    Public Function ftnTicCmd(ByRef strArguements As String, ByRef boolReadResult As Boolean) As String
        ' Call the ticcmd.exe program with the arguments provided
        ftnTicCmd = " "
        Dim procTic_L As System.Diagnostics.Process
        Dim psiTic_L As System.Diagnostics.ProcessStartInfo

        Try
            Dim timeOut As Date = Now.AddMilliseconds(1000)      ' Time to exit the loop if not completed
            ' Tic calls are serialised through boolTicCmdBusy. After 1 s the call goes ahead
            ' regardless.
            Do While boolTicCmdBusy And Now < timeOut
                Call subWait_ms(15)
            Loop

            boolTicCmdBusy = True
            psiTic_L = New System.Diagnostics.ProcessStartInfo("ticcmd.exe", strArguements)
            psiTic_L.WindowStyle = ProcessWindowStyle.Hidden
            psiTic_L.CreateNoWindow = True
            ' Redirecting output requires UseShellExecute = False. Without reading, the process is
            ' started and not waited on, and " " is returned.
            If boolReadResult Then
                psiTic_L.UseShellExecute = False
                psiTic_L.RedirectStandardOutput = True
            End If
            procTic_L = New System.Diagnostics.Process
            procTic_L.StartInfo = psiTic_L
            procTic_L.Start()
            If boolReadResult Then
                ' ReadToEnd blocks until ticcmd closes its output, so reads are synchronous while
                ' plain commands are not.
                ftnTicCmd = procTic_L.StandardOutput.ReadToEnd()
                procTic_L.Close()
            End If

            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnTicCmd:   " & strArguements & ftnTicCmd)
            boolTicCmdBusy = False
        Catch ex As Exception
            frmDebug.subWriteLogs(" ftnTicCmd FAILED :  " & strArguements & vbCrLf & ftnTicCmd)
            ftnTicCmd = "FAILED "
            boolTicCmdBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnTicCmd :  " & ex.ToString)
        End Try
    End Function


    '============================================================================================================
    Public Sub subResetTic(ByRef intPower As Integer)
        '------------------------------------------------------------------------------------
        ' This command clears the speed, position and acceleraction parameters for both motors

        Dim intStepsVelocity As Integer = ftnCmsToSteps(sngBotLinearVelocityPlanned * 10000)      ' Velocity - Tic requirement units are 0.0001 steps/sec 
        Dim intStepsAccel As Integer = ftnCmsToSteps(sngBotLinearAcceleration * 10000)                ' Acceleration - Tic requirement is also
        Dim ttp As ThreadPriority = Thread.CurrentThread.Priority      ' Save the thread priority, raise the priority
        Thread.CurrentThread.Priority = ThreadPriority.Highest         ' Raise the thread priority
        ' The move is marked as a halt in progress before halting, then marked not moving once
        ' both positions are zeroed.
        Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True, tmiMoveInfo.sngBotLinearVelocity)
        Call ftnTicCmd(" -d " & strGBot825SNL & " --halt-and-set-position 0 ", False)
        Call ftnTicCmd(" -d " & strGBot825SNR & " --halt-and-set-position 0 ", False)
        intStepOffsetL = 0
        intStepOffsetR = 0
        Thread.CurrentThread.Priority = ttp            ' Restore thread priority

        Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, tmiMoveInfo.sngBotLinearVelocity)
        ' This pause lets both drivers settle before they are reconfigured.
        subWait_ms(500)

        ' The drivers are reconfigured only after the halt. Step mode, decay, current, limits and
        ' speed are set on each.
        Call ftnTicCmd(" -d " & strGBot825SNL & " --resume --step-mode " & constMicroSteps & " --decay mixed --current " & (Math.Min(intPower * constCurrent, 1500)).ToString & " --max-accel " & intStepsAccel & " --max-decel " & intStepsAccel & " --max-speed " & intStepsVelocity, False)
        Call ftnTicCmd(" -d " & strGBot825SNR & " --resume --step-mode " & constMicroSteps & " --decay mixed --current " & (Math.Min(intPower * constCurrent, 1500)).ToString & " --max-accel " & intStepsAccel & " --max-decel " & intStepsAccel & " --max-speed " & intStepsVelocity, False)
        ' The target is set to 0, which equals the position just set, so the motors hold still.
        Call ftnTicCmd(" -d " & strGBot825SNL & " -p 0 ", False)
        Call ftnTicCmd(" -d " & strGBot825SNR & " -p 0 ", False)
        Call ftnTicCmd(" -d " & strGBot825SNL & " --resume --clear-driver-error", False)
        Call ftnTicCmd(" -d " & strGBot825SNR & " --resume --clear-driver-error", False)


    End Sub

    '============================================================================================================
    Public Function ftnGBot825Status(ByRef boolLeftWheel As Boolean) As String
        ' Report the status of the tic 825 Device of motor L or motor R
        ftnGBot825Status = " "
        Try
            If boolLeftWheel Then
                ftnGBot825Status = ftnTicCmd(" -d " & strGBot825SNL & " --status  ", True)
            Else
                ftnGBot825Status = ftnTicCmd(" -d " & strGBot825SNR & " --status  ", True)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" ftnGBot825Status FAILED :  " & vbCrLf & ftnGBot825Status)
            ftnGBot825Status = "FAILED"
            frmDebug.subWriteLogs(" EXCEPTION in ftnGBot825Status :  " & ex.ToString)
        End Try
    End Function

    '============================================================================================================
    Public Function ftnReadParameter(ByRef strParameterName As String, ByRef boolLeftWheel As Boolean) As String
        ' Report the parameters from the most recent Tic status  report
        ftnReadParameter = "0"
        Dim strStatus As String = ""                     ' Status info transfered from the 825 motor controller

        Try
            strStatus = ftnGBot825Status(boolLeftWheel)
            ' Format and parse the status string

            strStatus = Replace(strStatus, vbCrLf, ":")
            strStatus = Replace(strStatus, " ", "")
            strStatus = Replace(strStatus, ":", " ")
            Dim strParsedStatus() As String = strStatus.Split(" ")

            ' A status with 10 tokens or fewer is treated as incomplete. It is retried once,
            ' guarded by boolRetried, then "FAILED" is returned.
            If strParsedStatus.Length > 10 Then
                'Find the parameter and return it
                boolRetried = False
                Dim i As Integer = 0
                ' Labels are matched as substrings with spaces removed, and the first match wins.
                ' The value returned is the token after the label.
                Do While i < strParsedStatus.Length - 2 And InStr(strParsedStatus(i), strParameterName) = 0
                    i = i + 1
                Loop
                If i < strParsedStatus.Length - 1 Then
                    ftnReadParameter = strParsedStatus(i + 1)
                Else
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ============================ ftnReadParameter:  WARNING - incomplete status " & vbCrLf & strStatus)
                    boolRetried = True
                    ftnReadParameter = ftnReadParameter(strParameterName, boolLeftWheel)
                End If

                If boolDebugGBotIF Then
                    Do While i < strParsedStatus.Length - 3 And InStr(strParsedStatus(i), "themotor") = 0
                        i = i + 1
                    Loop
                    ' In debug mode, the two tokens after the "themotor" label are expected to
                    ' read "None". Anything else is logged as a driver error.
                    If strParsedStatus(i + 1) <> "None" Or strParsedStatus(i + 3) <> "None" Then
                        Call subWait_ms(100)
                        frmDebug.subWriteLogs("  ftnReadParameter :  WARNING - ERRORS detected while reading  " & strParameterName & " / boolLeftWheel = " & boolLeftWheel & vbCrLf & strParsedStatus(i) & "   " & strParsedStatus(i + 1) & vbCrLf & strParsedStatus(i + 2) & "   " & strParsedStatus(i + 3))
                    End If
                End If

            ElseIf Not boolRetried Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ============================ ftnReadParameter:  WARNING - invalid status " & vbCrLf & strStatus)
                boolRetried = True
                ftnReadParameter = ftnReadParameter(strParameterName, boolLeftWheel)
            Else
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ============================ ftnReadParameter:  FAILED to read status " & vbCrLf & strStatus)
                ftnReadParameter = "FAILED"
            End If
            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnReadParameter:  " & strParameterName & " = " & ftnReadParameter)
        Catch ex As Exception
            boolRetried = False
            ftnReadParameter = "FAILED ex"
            frmDebug.subWriteLogs(" EXCEPTION in ftnReadParameter :  " & ex.ToString)
            frmDebug.subWriteLogs("  ftnReadParameter:  strStatus = " & vbCrLf & strStatus)

        End Try
    End Function

    '============================================================================================================
    Public Function ftnMoving() As Boolean
        ' Check the velocity of the bot and decide if the bot is still moving
        Try
            ' Bot may not be moving when it just started a move or has just stopped the move.
            '     ftnMoving might return false value until complete stop and return value schanges to OK
            '     at that time the ftnMoving returns TRUE and the move end controls are executed
            If ftnElapsedTimeS() < 2 Or tmiMoveInfo.boolMoveCommandInProgress = True Or boolMoveCommandBusy = True Then
                ' Reports moving during the first 2 s and while a move command is being sent. This
                ' stops a move from being ended while the wheels are still speeding up.
                ftnMoving = True
            Else
                ' Only the left wheel's velocity decides the result. A failed read is retried
                ' once, and "FAILED" evaluates to 0, meaning stopped.
                Dim strStatus As String = ftnReadParameter("Currentvelocity", True)
                If strStatus = "FAILED" Then strStatus = ftnReadParameter("Currentvelocity", True)
                Dim sngStatusV1 As Single = Val(strStatus)

                ftnMoving = (sngStatusV1 <> 0)
                If boolDebugGBotIF Then
                    Dim strStatusR As String = ftnReadParameter("Currentvelocity", False)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ****************  ftnMoving :  Velocity Left /Right = " & strStatus & " / " & strStatusR)
                    ftnMoving = sngStatusV1 <> 0 And Val(strStatusR) <> 0
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMoving :  " & ex.ToString)
            ' On error the robot is reported as still moving, so a failed read never ends a move
            ' early.
            ftnMoving = True
        End Try
    End Function

    '============================================================================================================
    Private Function ftnGetPoseFromOdometryTop() As String
        '  Read the total distance traveled since going to TIMED mode
        '  Convert distancet oreading left and right from last measurement
        Dim tmiLastMoveInfo As typeMoveInfo              ' Information about the previous move
        Dim sngDistanceL As Single                       ' Distance traveled (inches) by left wheel
        Dim sngDistanceR As Single                       ' Distance traveled (inches) by right wheel
        Dim tbpDeadReconing As typeBotPose  ' Pose based on deadreconing

        '----- Calculate Pose using last Pose from the Last torqe off and deadreconning
        tbpDeadReconing = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)

        ' Driver status is not read while a move command is being sent. In that case only the
        ' dead-reckoning pose is reported.
        If Not tmiMoveInfo.boolMoveCommandInProgress And Not boolMoveCommandBusy Then
            tmiLastMoveInfo = ftnGetMoveInfo()         ' Variables returned could have a possible memory conflict
            Call subGetRawOdometrGBot825(sngDistanceL, sngDistanceR) 'inches

            ' 999999 is the marker subGetRawOdometrGBot825 sets when the position read failed
            ' twice. The dead-reckoning pose is then returned unchanged.
            If sngDistanceL <> 999999 Then
                Select Case tmiLastMoveInfo.tomTypeOfMove
                    Case TypeOfMove.TURN
                        Dim sngAngleCorrected As Single      ' Orientation (degrees) corrected for hysterises
                        sngDistanceL = -sngDistanceL        ' Switch L wheel direction indicator for the turn compensation
                        If sngDistanceL > 0 Then
                            ' Turn angle in degrees is arc length × 360 / (pi × wheel separation).
                            ' Example: separation 20 and arc 15.708 gives 90 degrees, before the
                            ' angular-velocity term is added.
                            tbpDeadReconing.Orientation = sngDistanceL * 360 / sngBotWheelSeparation / Math.PI +
                                                     sngBotAngularVelocity * 0.045      ' (steps in degrees)
                            sngAngleCorrected = ftnHysterisesCorrectedAngle(tbpDeadReconing.Orientation)
                        Else
                            tbpDeadReconing.Orientation = sngDistanceL * 360 / sngBotWheelSeparation / Math.PI -
                                                     sngBotAngularVelocity * 0.045      ' (steps in degrees)
                            sngAngleCorrected = ftnHysterisesCorrectedAngle(tbpDeadReconing.Orientation)
                        End If
                        tbpDeadReconing = ftnTurnDR(tmiLastMoveInfo.tbpStartingPose, sngAngleCorrected, True)

                    Case TypeOfMove.FWD
                        Dim sngDistanceCorrected As Single
                        If sngDistanceL > 0 Then
                            Dim s As Single = sngDistanceL + sngBotLinearVelocityPlanned * 0.045
                            ' Orientation is only used as scratch space for the corrected distance
                            ' here. It is overwritten by the dead-reckoning result below.
                            tbpDeadReconing.Orientation = ftnCmToInches(s)
                            sngDistanceCorrected = ftnHysterisesCorrectedDistance(tbpDeadReconing.Orientation)
                        Else
                            Dim s As Single = sngDistanceL - sngBotLinearVelocityPlanned * 0.045
                            tbpDeadReconing.Orientation = ftnCmToInches(s)
                            sngDistanceCorrected = ftnHysterisesCorrectedDistance(tbpDeadReconing.Orientation)
                        End If

                        tbpDeadReconing = ftnFwdDR(tmiLastMoveInfo.tbpStartingPose, sngDistanceCorrected, True)

                    Case TypeOfMove.CURVE
                        Dim sngDistanceCorrected As Single
                        If sngDistanceL > 0 Then
                            Dim s As Single = sngDistanceL + sngBotLinearVelocityPlanned * 0.045
                            tbpDeadReconing.Orientation = ftnCmToInches(s)
                            sngDistanceCorrected = ftnHysterisesCorrectedDistance(tbpDeadReconing.Orientation)
                        Else
                            Dim s As Single = sngDistanceL - sngBotLinearVelocityPlanned * 0.045
                            tbpDeadReconing.Orientation = ftnCmToInches(s)
                            sngDistanceCorrected = ftnHysterisesCorrectedDistance(tbpDeadReconing.Orientation)
                        End If
                        tbpDeadReconing = ftnCurve_DR(tmiLastMoveInfo.tbpStartingPose,
                                  sngDistanceCorrected, tmiLastMoveInfo.tbpTargetPose, True)
                End Select
            End If
        End If

        If boolDebugGBotIF Then frmDebug.subWritePose(ftnElapsedTimeS() & " =============== ftnGetPoseFromOdometryTop: tbpPose ", tbpDeadReconing)
        Return "OK " & tbpDeadReconing.Location.X.ToString & " " & tbpDeadReconing.Location.Y.ToString & " " & tbpDeadReconing.Orientation
    End Function

    '============================================================================================================
    Public Sub subGetRawOdometrGBot825(ByRef sngCmsL As Single, ByRef sngCmsR As Single)
        '----- Calculate sngCmsL and sngCmsR since last detected power outage
        Dim strStatusL As String

        If boolDebugGBotIF Then frmDebug.subWriteLogs("=== subGetRawOdometrGBot825: START")

        '----- Left Wheel
        ' read the traveled distancefrom status
        strStatusL = ftnReadParameter("Currentposition", True)
        If strStatusL = "FAILED" Then strStatusL = ftnReadParameter("Currentposition", True)
        ' "FAILED" after one retry becomes the 999999 marker that callers test for.
        If strStatusL = "FAILED" Then
            sngCmsL = 999999
        Else
            ' Subtracting intStepOffsetL gives the travel since the last move start or update, not
            ' the raw driver position.
            sngCmsL = ftnStepsToCms(Val(strStatusL) - intStepOffsetL)
        End If
        If boolDebugOdometry Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetRawOdometrGBot825:  sngCmsL raw       = " & sngCmsL & ":   sngCmsR raw      = " & sngCmsR)
    End Sub

    '============================================================================================================
    Public Function ftnHysterisesCorrectedDistance(ByRef sngDistanceFromStart As Single) As Single
        ' Correct sngDistanceSinceFramesaved for the hysterisis of the drive control, reduce the distance by -1
        If tmiMoveInfo.boolCourseCorrection Then
            ' During a course correction the reading is used as is, with no hysteresis taken off.
            ftnHysterisesCorrectedDistance = sngDistanceFromStart
        ElseIf sngDistanceFromStart > 0 Then
            ' The distance is moved 1 toward zero and clamped at zero. Examples: 10 gives 9, 0.4
            ' gives 0, and -3 gives -2.
            ftnHysterisesCorrectedDistance = Math.Max(0, sngDistanceFromStart - constER1FwdHysterises)
        Else
            ftnHysterisesCorrectedDistance = Math.Min(0, sngDistanceFromStart + constER1FwdHysterises)
        End If
    End Function

    '============================================================================================================
    Public Function ftnHysterisesCorrectedAngle(ByRef sngAngleTraveled As Single) As Single
        ' Correct sngAngleTraveled for the hysterisis of the drive control, reduce the angle by -1
        If Math.Abs(sngAngleTraveled) < constER1TurnHysterises Then ftnHysterisesCorrectedAngle = 0
        If sngAngleTraveled > 0 Then
            ' Worked example: 95 degrees traveled gives 95 - 0.5 - 4.75 = 89.75. Max(0, ...) keeps
            ' the result from changing sign.
            ftnHysterisesCorrectedAngle = Math.Max(0, sngAngleTraveled - constER1TurnHysterises -
                                               sngAngleTraveled / constTurnFudgeFactor)
        Else
            ftnHysterisesCorrectedAngle = Math.Min(0, sngAngleTraveled + constER1TurnHysterises -
                                               sngAngleTraveled / constTurnFudgeFactor)
        End If
    End Function

    '============================================================================================================
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        'Get the battery status and convert to voltage
        Dim strBatteryStatus As String                  ' BAttery voltage provided by status of the Pololu

        Try
            ' While a move is being sent, the last stored voltage is shown instead of reading the
            ' driver.
            If tmiMoveInfo.boolMoveCommandInProgress Or boolMoveCommandBusy Then
                strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
            Else
                strBatteryStatus = ftnReadParameter("voltage", True)
                If strBatteryStatus = "FAILED" Then strBatteryStatus = ftnReadParameter("voltage", True)
                ' The tic status uses  milli Volts as the unit for voltage.  Remove the V units
                ftnGetBattery = Replace(strBatteryStatus, "V", "")
                sngBotBatteryVoltage = Val(ftnGetBattery)      ' Battery voltage from the Status command when last called
                ' A reading of 0 is shown as unknown and, when connected, reported aloud.
                If sngBotBatteryVoltage = 0 Then
                    strStatusBotVoltage = "   ??   "
                    If boolBotConnected Then ftnGBot_Command("play phrase 'No power'")
                Else
                    strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                End If
            End If
        Catch ex As Exception
            ftnGetBattery = "8888"
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetBattery :  " & ex.ToString)
        End Try
    End Function

    '============================================================================================================
    Public Function ftnCmsToSteps(ByRef sngCms As Single) As Integer
        ' Rounds to the nearest step. Example: 10 cm gives 2139. Velocity × 10000 overflows
        ' Integer above about 1004 cm/s.
        ftnCmsToSteps = CInt(CInt(sngCms * constCmToSteps))
    End Function

    '============================================================================================================
    Public Function ftnStepsToCms(ByRef intSteps As Integer) As Single
        ' Inverse of ftnCmsToSteps. Example: 2139 steps gives about 9.9998 cm.
        ftnStepsToCms = intSteps / constCmToSteps
    End Function

End Module
End Namespace
