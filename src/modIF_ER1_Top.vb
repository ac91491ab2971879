' Turns space-separated text commands into opcode sequences for a two-wheeled robot's motion
' controller, with axis 0 and axis 1 as its two wheels, and answers each command with a short
' string. ftnER1_Command is the entry point: it passes "move", "battery", "input analog", "pose",
' "moving", "bumper" and "stop" to their handlers, and every controller call goes through
' ftnSendER1_CommandTop. Moves first reset the wheels with subResetWheels, then send targets
' through subMoveCommand, which starts both axes with subUpdateAll and, for a move from rest,
' blocks until tmiMoveInfo.boolBotIsMoving clears. Odometry reads the commanded positions back,
' converts steps to cms with ER1Metrics, and takes off the same hysteresis padding the move
' methods added. State is shared through module-level values such as tmiMoveInfo, tbpBotPose, the
' planned poses and the boolStop, boolShutDown and boolSimulatedMovement flags.
Namespace TorreRio
Module modIF_ER1_Top
    ''' <summary>
    ''' Divisor for the angle-proportional part of turn padding: a 90 degree turn gets 90/60 = 1.5
    ''' degrees on top of the fixed padding.
    ''' </summary>
    Private Const sngTurnFudgeFactor As Single = 60
    ''' <summary>
    ''' Padding in inches added to forward targets in ftnMoveFwd before the inch-to-cm conversion;
    ''' ftnHysterisesCorrectedDistance removes it again.
    ''' </summary>
    Private Const constER1FwdHysterises As Integer = 1
    ''' <summary>
    ''' Fixed padding in degrees added to turn targets in ftnMoveTurn; ftnHysterisesCorrectedAngle
    ''' removes it, together with the angle/sngTurnFudgeFactor part.
    ''' </summary>
    Private Const constER1TurnHysterises As Single = 0.5!

    ''' <summary>
    ''' Profile mode values sent with SetProfileMode in subResetWheel; the move methods always pass
    ''' 0, the Trapezoidal value.
    ''' </summary>
    Class PLProfile
        Public Const Trapezoidal As Byte = 0
        Public Const Contouring As Byte = 1
        Public Const SCurve As Byte = 2
    End Class
    Class ER1Default
        ''' <summary>
        ''' Equals the 245 base used in the move methods' acceleration formulas, so a planned
        ''' acceleration of 70 (forward) or 200 (turn) gives exactly this value.
        ''' </summary>
        Public Const Acceleration As Integer = 245 'Counts/sec^2
        Public Const Deceleration As Integer = 245 'Counts/sec^2
        Public Const Cycle As Integer = 204
    End Class
    Class ER1Metrics
        ''' <summary>
        ''' Together with WheelPer this sets the conversion used by ftnCmsToSteps and ftnStepsToCms,
        ''' about 1717.6 counts per cm (53760 / 31.3).
        ''' </summary>
        Public Const CountsPerRev As Integer = 53760
        Public Const WheelPer As Double = 31.3 'cms
    End Class
    Class PLMotionCompleteMode
        ''' <summary>
        ''' subMoveCommand sends SetMotionCompleteMode with a data value of 0, the Commanded value
        ''' here.
        ''' </summary>
        Public Const Commanded As Integer = 0
        Public Const Actual As Integer = 1
    End Class

    ''' <summary>
    ''' One-byte opcodes passed as the third argument of ftnSendER1_CommandTop; the second argument
    ''' picks the axis (0 or 1).
    ''' </summary>
    Class classPilotSet
        Public Const AdjustActualPostion As [Byte] = &HF5
        Public Const ClearInterrupt As [Byte] = &HAC
        Public Const ClearPositionError As [Byte] = &H47
        Public Const GetAcceleration As [Byte] = &H4C
        Public Const GetActivityStatus As [Byte] = &HA6
        Public Const GetActualPosition As [Byte] = &H37
        Public Const GetActualPositionUnits As [Byte] = &HBF
        Public Const GetActualVelocity As [Byte] = &HAD
        Public Const GetAutoStopMode As [Byte] = &HD3
        Public Const GetAxisMode As [Byte] = &H88
        Public Const GetAxisOutSource As [Byte] = &HEE
        Public Const GetBreakpoint As [Byte] = &HD5
        Public Const GetBreakpointValue As [Byte] = &HD7
        Public Const GetBufferFunction As [Byte] = &HCB
        Public Const GetBufferLength As [Byte] = &HC3
        Public Const GetBufferReadIndex As [Byte] = &HC7
        Public Const GetBufferStart As [Byte] = &HC1
        Public Const GetBufferWriteIndex As [Byte] = &HC5
        Public Const GetCaptureSource As [Byte] = &HD9
        Public Const GetCaptureValue As [Byte] = &H36
        Public Const GetChecksum As [Byte] = &HF8
        Public Const GetCommandedAcceleration As [Byte] = &HA7
        Public Const GetCommandedPosition As [Byte] = &H1D
        Public Const GetCommandedVelocity As [Byte] = &H1E
        Public Const GetCommutationMode As [Byte] = &HE3
        Public Const GetCurrentMotorCommand As [Byte] = &H3A
        Public Const GetDeceleration As [Byte] = &H92
        Public Const GetDerivative As [Byte] = &H9B
        Public Const GetDerivativeTime As [Byte] = &H9D
        Public Const GetDiagnosticPortMode As [Byte] = &H8A
        Public Const GetEncoderModulus As [Byte] = &H8E
        Public Const GetEncoderSource As [Byte] = &HDB
        Public Const GetEncoderToStepRatio As [Byte] = &HDF
        Public Const GetEventStatus As [Byte] = &H31
        Public Const GetHostIOError As [Byte] = &HA5
        Public Const GetIntegral As [Byte] = &H9A
        Public Const GetIntegrationLimit As [Byte] = &H96
        Public Const GetInterruptAxis As [Byte] = &HE1
        Public Const GetInterruptMask As [Byte] = &H56
        Public Const GetJerk As [Byte] = &H58
        Public Const GetKaff As [Byte] = &H94
        Public Const GetKd As [Byte] = &H52
        Public Const GetKi As [Byte] = &H51
        Public Const GetKout As [Byte] = &H9F
        Public Const GetKp As [Byte] = &H50
        Public Const GetKvff As [Byte] = &H54
        Public Const GetLimitSwitchMode As [Byte] = &H81
        Public Const GetMotionCompleteMode As [Byte] = &HEC
        Public Const GetMotorBias As [Byte] = &H2D
        Public Const GetMotorCommand As [Byte] = &H69
        Public Const GetMotorLimit As [Byte] = &H7
        Public Const GetMotorMode As [Byte] = &HDD
        Public Const GetNumberPhases As [Byte] = &H86
        Public Const GetOutputMode As [Byte] = &H6E
        Public Const GetPhaseAngle As [Byte] = &H2C
        Public Const GetPhaseCommand As [Byte] = &HEA
        Public Const GetPhaseCorrectionMode As [Byte] = &HE9
        Public Const GetPhaseCounts As [Byte] = &H7D
        Public Const GetPhaseInitializeMode As [Byte] = &HE5
        Public Const GetPhaseInitializeTime As [Byte] = &H7C
        Public Const GetPhaseOffset As [Byte] = &H7B
        Public Const GetPhasePrescale As [Byte] = &HE7
        Public Const GetPosition As [Byte] = &H4A
        Public Const GetPositionError As [Byte] = &H99
        Public Const GetPostionErrorLimit As [Byte] = &H98
        Public Const GetProfileMode As [Byte] = &HA1
        Public Const GetSampleTime As [Byte] = &H61
        Public Const GetSerialPortMode As [Byte] = &H8C
        Public Const GetSettleTime As [Byte] = &HAB
        Public Const GetSettleWindow As [Byte] = &HBD
        Public Const GetSignalStatus As [Byte] = &HA4
        Public Const GetSignalSense As [Byte] = &HA3
        Public Const GetStartMode As [Byte] = &HCD
        Public Const GetStartVelocity As [Byte] = &H6B
        Public Const GetStopMode As [Byte] = &HD1
        Public Const GetSynchronizationMode As [Byte] = &HF3
        Public Const GetTime As [Byte] = &H3E
        Public Const GetTraceCount As [Byte] = &HBB
        Public Const GetTraceMode As [Byte] = &HB1
        Public Const GetTracePeriod As [Byte] = &HB9
        Public Const GetTraceStart As [Byte] = &HB3
        Public Const GetTraceStatus As [Byte] = &HBA
        Public Const GetTraceStop As [Byte] = &HB5
        Public Const GetTraceVariable As [Byte] = &HB7
        Public Const GetTrackingWindow As [Byte] = &HA9
        Public Const GetVelocity As [Byte] = &H4B
        Public Const GetVersion As [Byte] = &H8F
        Public Const InitializPhase As [Byte] = &H7A
        Public Const NoOperation As [Byte] = &H0
        Public Const ReadAnalog As [Byte] = &HEF
        Public Const ReadBuffer As [Byte] = &HC9
        Public Const ReadIO As [Byte] = &H83
        Public Const Reset As [Byte] = &H39
        Public Const ResetEventStatus As [Byte] = &H34
        Public Const SetAcceleration As [Byte] = &H90
        Public Const SetActualPositionUnits As [Byte] = &HBE
        Public Const SetActualPostion As [Byte] = &H4D
        Public Const SetAutoStopMode As [Byte] = &HD2
        Public Const SetAxisMode As [Byte] = &H87
        Public Const SetAxisOutSource As [Byte] = &HED
        Public Const SetBreakpoint As [Byte] = &HD4
        Public Const SetBreakpointValue As [Byte] = &HD6
        Public Const SetBufferFunction As [Byte] = &HCA
        Public Const SetbufferLength As [Byte] = &HC2
        Public Const SetBufferReadIndex As [Byte] = &HC6
        Public Const SetBufferStart As [Byte] = &HC0
        Public Const SetBufferWriteIndex As [Byte] = &HC4
        Public Const SetCaptureSource As [Byte] = &HD8
        Public Const SetCommutationMode As [Byte] = &HE2
        Public Const SetDeceleration As [Byte] = &H91
        Public Const SetDerivativeTime As [Byte] = &H9C
        Public Const SetDiagnosticPortMode As [Byte] = &H89
        Public Const SetEncoderModulus As [Byte] = &H8D
        Public Const SetEncoderSource As [Byte] = &HDA
        Public Const SetEncoderToStepRatio As [Byte] = &HDE
        Public Const SetInterruptMask As [Byte] = &H2F
        Public Const SetIntegrationLimit As [Byte] = &H95
        Public Const SetJerk As [Byte] = &H13
        Public Const SetKaff As [Byte] = &H93
        Public Const SetKd As [Byte] = &H27
        Public Const SetKi As [Byte] = &H26
        Public Const SetKout As [Byte] = &H9E
        Public Const SetKp As [Byte] = &H25
        Public Const SetKvff As [Byte] = &H2B
        Public Const SetLimitSwitchMode As [Byte] = &H80
        Public Const SetMotionCompleteMode As [Byte] = &HEB
        Public Const SetMotorBias As [Byte] = &HF
        Public Const SetMotorCommand As [Byte] = &H77
        Public Const SetMotorLimit As [Byte] = &H6
        Public Const SetMotorMode As [Byte] = &HDC
        Public Const SetNumberPhases As [Byte] = &H85
        Public Const SetOutputMode As [Byte] = &HE0
        Public Const SetPhaseAngle As [Byte] = &H84
        Public Const SetPhaseCorrectionMode As [Byte] = &HE8
        Public Const SetPhaseCounts As [Byte] = &H75
        Public Const SetPhaseInitializeMode As [Byte] = &HE4
        Public Const SetPhaseInitializeTime As [Byte] = &H72
        Public Const SetPhaseOffset As [Byte] = &H76
        Public Const SetPhasePrescale As [Byte] = &HE6
        Public Const SetPosition As [Byte] = &H10
        Public Const SetPostionErrorLimit As [Byte] = &H97
        Public Const SetProfileMode As [Byte] = &HA0
        Public Const SetSampleTime As [Byte] = &H38
        Public Const SetSerialPortMode As [Byte] = &H8B
        Public Const SetSettleTime As [Byte] = &HAA
        Public Const SetSettleWindow As [Byte] = &HBC
        Public Const SetSignalSense As [Byte] = &HA2
        Public Const SetStartMode As [Byte] = &HCC
        Public Const SetStartVelocity As [Byte] = &H6A
        Public Const SetStopMode As [Byte] = &HD0
        Public Const SetSynchronizationMode As [Byte] = &HF2
        Public Const SetTraceMode As [Byte] = &HB0
        Public Const SetTracePeriod As [Byte] = &HB8
        Public Const SetTraceStart As [Byte] = &HB2
        Public Const SetTraceStop As [Byte] = &HB4
        Public Const SetTraceVariable As [Byte] = &HB6
        Public Const SetTrackingWindow As [Byte] = &HA8
        Public Const SetVelocity As [Byte] = &H11
        Public Const Update As [Byte] = &H1A
        Public Const WriteBuffer As [Byte] = &HC8
        Public Const WriteIO As [Byte] = &H82
    End Class

    ''' <summary>
    ''' Returns "" when shut down, when movement is simulated, for an unrecognised first word, for
    ''' "move" while boolStop is set, and for "input" with no second word. Splitting an empty string
    ''' yields a single empty element, so no case matches and "" is returned.
    ''' </summary>
    Public Function ftnER1_Command(ByRef strCommand As String) As String
        Const TOP_ER1 = ">>>>>> ftnER1_Command: START "

        Dim strResult As String = ""
        Dim strParsedCommand() As String 'Array holding the space-delimited substrings in the input string
        If boolDebugER1IF Then
            frmDebug.subWriteLogs(" }}}}}}}}}}==== ")
            frmDebug.subWriteLogs(" }}}}}}}}}}====     Sent to Bot:    " & strCommand)
        End If
        ' Words are split on single spaces only, so repeated spaces produce empty entries that
        ' shift the later indexes.
        strParsedCommand = strCommand.Split(" "c) 'Split the input strCommand up into pieces

        If Not boolShutDown And Not boolSimulatedMovement Then

            Select Case strParsedCommand(0) 'Choose what to do with it depending on what the first term of the command is

                Case "move"
                    If boolStop = False Then
                        strResult = ftnMoveCommand(strParsedCommand, strCommand)
                    End If

                Case "battery"
                    strResult = ftnGetBattery(strParsedCommand, strCommand)

                Case "input"
                    ' UBound of 0 means only the word "input" was given; this guard stops
                    ' strParsedCommand(1) from being read out of range.
                    If UBound(strParsedCommand) <= 0 Then Return ""
                    If strParsedCommand(1) = "analog" Then strResult = ftnGetAnalog(strParsedCommand, strCommand)

                Case "pose"
                    strResult = ftnGetPoseFromOdometryTop()

                Case "moving"
                    strResult = ftnMoving()


                Case "bumper"
                    strResult = ftnGetBumper(strParsedCommand, strCommand)

                Case "stop"
                    ' An optional second word sets the power percent used once the wheels have
                    ' stopped; Val turns a non-numeric word into 0, and when the word is absent
                    ' intPowerStopped is used.
                    strResult = ftnStop(strParsedCommand, If(UBound(strParsedCommand) >= 1, CInt(Val(strParsedCommand(1))), intPowerStopped))

            End Select
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Returns "True" or "False". While a move command is in progress with a nonzero move type, it
    ''' answers from the cached moving flag without querying the controller.
    ''' </summary>
    Public Function ftnMoving() As String

        Const TOP = ">>>>>> ftnMoving: "
        Const FILL = "                    "

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnMoving: START")

        If tmiMoveInfo.boolMoveCommandInProgress And tmiMoveInfo.tomTypeOfMove <> 0 Then
            Return CStr(boolBotConnected And tmiMoveInfo.boolBotIsMoving)
        End If

        ' Bit 0 of each axis's event status is masked out; a clear bit on either axis counts as
        ' still moving in the result below.
        Dim bytReply0 As Byte = CByte(ftnSendER1_CommandTop(4, 0, classPilotSet.GetEventStatus, 0, 0, 0, 0, 0, 0, 2) And 1)
        Dim bytReply1 As Byte = CByte(ftnSendER1_CommandTop(4, 1, classPilotSet.GetEventStatus, 0, 0, 0, 0, 0, 0, 2) And 1)

        ' The in-progress flag also counts as moving, so this can report "True" even when both
        ' status bits are set.
        Return (boolBotConnected And (bytReply0 = 0 Or bytReply1 = 0 Or tmiMoveInfo.boolMoveCommandInProgress)).ToString
    End Function

    ''' <summary>
    ''' Dispatches on the module-level tomTypeOfMovePlanned, not on the command text; the text is
    ''' passed on only for its distance or angle word. Any other planned type sends nothing, and the
    ''' result is always "OK".
    ''' </summary>
    Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String
        Const TOP As String = ">>>>>> ftnMoveCommand: "
        Const FILL As String = "                      "

        Const TIME_TO_WAIT_FOR_STOP_MS As Integer = 45
        Const COMMAND_INPUT_RESPONSE As String = "OK"

        Dim strResult As String = COMMAND_INPUT_RESPONSE

        If boolDebugDrive Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & " ftnMoveCommand: " & strCommand)

        With tmiMoveInfo

            If tomTypeOfMovePlanned = TypeOfMove.TURN Then
                ftnMoveTurn(strParsedText)

            ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Then
                ftnMoveFwd(strParsedText)

            ElseIf tomTypeOfMovePlanned = TypeOfMove.CURVE Then
                ftnMoveCurved()

            End If
        End With

        Return strResult

    End Function

    ''' <summary>
    ''' Spins in place by the angle in degrees from the second word. Both wheels get the same signed
    ''' step count, while forward moves use opposite signs.
    ''' </summary>
    Public Function ftnMoveTurn(ByRef strParsedText() As String) As String
        '*********************************************************************************************************************
        'ER1

        Const COMMAND_INPUT_RESPONSE As String = "OK"

        Dim strResult As String = COMMAND_INPUT_RESPONSE
        ' Velocity is the planned angular velocity scaled by 4100 into controller units.
        Dim intVelocity As Integer = CInt(4100 * sngBotAngularVelocity)
        Dim sngAngle As Single = CType(Val(strParsedText(1)), Single)

        ' Pads the angle away from zero unless course-correcting: 90 becomes 90 + 0.5 + 1.5 = 92,
        ' and -90 becomes -90 - (0.5 + 1.5) = -92. An angle of 0 takes the negative branch and
        ' becomes -0.5.
        If tmiMoveInfo.boolCourseCorrection = False Then sngAngle += If(sngAngle > 0, constER1TurnHysterises + sngAngle / sngTurnFudgeFactor, -(constER1TurnHysterises - sngAngle / sngTurnFudgeFactor))
        ' Each wheel's arc is its share of the circle whose diameter is the wheel separation:
        ' π·separation·angle/360. For 360 degrees that is one full circumference, π·separation.
        Dim intSteps As Integer = ftnCmsToSteps(CSng(-Math.PI * sngBotWheelSeparation / 360 * sngAngle))
        Dim bytProfile As Byte = 0
        ' With a planned angular acceleration of 200 this gives 245; 100 gives 123 after rounding.
        Dim intAcceleration As Integer = CInt(245 * sngBotAngularAcceleration / 200)
        subResetWheels(bytProfile, intAcceleration, intAcceleration)
        ' Both parameters receive the negated count, so axis 0 and axis 1 both get
        ' +π·sep·angle/360 in steps; ftnGetPoseFromOdometry adds the two axes back together to
        ' recover the angle.
        subMoveCommand(-intSteps, -intSteps, intVelocity, intVelocity)

        Return strResult
    End Function

    ''' <summary>
    ''' Drives straight by the distance in the second word, read as inches. Returns "OK" once
    ''' subMoveCommand returns, which for a move from rest is after the motion ends.
    ''' </summary>
    Public Function ftnMoveFwd(ByRef strParsedText() As String) As String
        '*********************************************************************************************************************
        'ER1
        Const TOP As String = ">>>>>> ftnMoveFwd: "
        Const FILL As String = "                      "

        Const COMMAND_INPUT_RESPONSE As String = "OK"

        Dim strResult As String = COMMAND_INPUT_RESPONSE

        Dim sngTargetDistance As Single = CType(Val(strParsedText(1)), Single)
        Dim intVelocity As Integer = CInt(18700 * sngBotLinearVelocityPlanned)
        ' Math.Sign keeps the padding pointing away from zero, so 12 becomes 13 and -12 becomes
        ' -13; a distance of 0 stays 0.
        If tmiMoveInfo.boolCourseCorrection = False Then sngTargetDistance += Math.Sign(sngTargetDistance) * constER1FwdHysterises
        Dim intSteps As Integer = ftnCmsToSteps(ftnInchesToCm(sngTargetDistance))
        Dim bytProfile As Byte = 0
        ' With a planned linear acceleration of 70 this gives 245, the ER1Default value.
        Dim intAcceleration As Integer = CInt(245 * sngBotLinearAcceleration / 70)
        subResetWheels(bytProfile, intAcceleration, intAcceleration)
        ' Opposite signs drive the wheels in the same direction: axis 0 gets +intSteps and axis 1
        ' gets -intSteps. This matches the (cms0 - cms1) / 2 average used in odometry.
        subMoveCommand(-intSteps, intSteps, intVelocity, intVelocity)

        Return strResult

    End Function

    ''' <summary>
    ''' Drives an arc between tbpStartingPosePlanned and tbpTargetPosePlanned. Each wheel gets a
    ''' different distance, speed and acceleration, derived from the radius and angle that
    ''' subDeriveCurveVariables returns.
    ''' </summary>
    Public Function ftnMoveCurved() As String
        '*********************************************************************************************************************
        'ER1 Curve request
        Const TOP As String = ">>>>>> ftnMoveCurve: "
        Const FILL As String = "                        "

        Const COMMAND_INPUT_RESPONSE As String = "OK"

        Dim strResult As String = COMMAND_INPUT_RESPONSE
        Dim bytProfile As Byte = 0

        Dim sngCurveRadiusInCms, sngThetaInDegrees, sngDistanceInCms As Single
        Dim boolCurvingForward As Boolean
        Dim tllTurnLeftOrRight As typeMapCoordinate
        Dim sngDistanceL, sngDistanceR As Single
        Dim intCmsL, intCmsR As Integer
        Dim sngHalfWheelSeparation As Single
        Dim sngRatio As Single
        Dim intVelocityL, intVelocityR, intAccelerationL, intAccelerationR As Integer

        subDeriveCurveVariables(tbpStartingPosePlanned, tbpTargetPosePlanned, sngCurveRadiusInCms, boolCurvingForward, tllTurnLeftOrRight, sngThetaInDegrees, sngDistanceInCms)
        ' The separation is converted to inches before halving, so the radius is combined with it
        ' in inches; the resulting distances are then converted back through ftnInchesToCm.
        sngHalfWheelSeparation = ftnCmToInches(sngBotWheelSeparation) / 2

        ' 0.01745329 is π/180, so each wheel's arc is (radius ± half separation) times the angle
        ' in radians. The outer arc goes to L and the inner arc to R.
        sngDistanceL = CSng(0.01745329 * (sngCurveRadiusInCms + sngHalfWheelSeparation) * sngThetaInDegrees)
        sngDistanceR = CSng(0.01745329 * (sngCurveRadiusInCms - sngHalfWheelSeparation) * sngThetaInDegrees)
        intCmsL = ftnCmsToSteps(ftnInchesToCm(sngDistanceL))
        intCmsR = ftnCmsToSteps(ftnInchesToCm(sngDistanceR))

        ' The ratio is the midpoint between 1 and L/R. For example, L/R = 1.5 gives (0.5/2) + 1 =
        ' 1.25. A zero R distance, where the radius equals half the separation, divides by zero
        ' here.
        sngRatio = ((sngDistanceL / sngDistanceR - 1) / 2) + 1

        Dim sngVfwd As Single = 18700 * sngBotLinearVelocityPlanned
        ' With sngVfwd = 1000 and ratio 1.25, L starts at 800 and R at 1250. Both caps below leave
        ' these unchanged, because 1250 is under 1.3·1000 and under 1.5·1000.
        intVelocityL = CInt(sngVfwd / sngRatio)
        intVelocityR = CInt(sngVfwd * sngRatio)
        ' When R exceeds 1.3·sngVfwd, L is scaled down by the same factor: ratio 1.5 gives R =
        ' 1500, and L becomes 667·1300/1500 ≈ 578. R itself is then capped at 1.5·sngVfwd.
        intVelocityL = CInt(intVelocityL * Math.Min(intVelocityR, 1.3 * sngVfwd) / intVelocityR) 'can't be faster and slower than the bounds.
        intVelocityR = CInt(Math.Min(intVelocityR, 1.5 * sngVfwd))

        ' The accelerations are increased by half again when the curve is issued while the wheels
        ' are already moving.
        If tmiMoveInfo.boolBotIsMoving Then
            intAccelerationL = CInt(245 * sngBotLinearAcceleration / 70 * sngRatio * 1.5)
            intAccelerationR = CInt(245 * sngBotLinearAcceleration / 70 / sngRatio * 1.5)
        Else
            intAccelerationL = CInt(245 * sngBotLinearAcceleration / 70 * sngRatio)
            intAccelerationR = CInt(245 * sngBotLinearAcceleration / 70 / sngRatio)
        End If

        ' Forward branch: axis 0 gets +intCmsR steps, intAccelerationR and intVelocityL; axis 1
        ' gets -intCmsL steps, intAccelerationL and intVelocityR. The reverse branch swaps each
        ' pair.
        If boolCurvingForward Then
            subResetWheels(bytProfile, intAccelerationR, intAccelerationL) 'swap acceleration for left and right
            subMoveCommand(-intCmsL, intCmsR, intVelocityL, intVelocityR)
        Else
            subResetWheels(bytProfile, intAccelerationL, intAccelerationR)
            subMoveCommand(-intCmsR, intCmsL, intVelocityR, intVelocityL)
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Axis 0 receives intAccelL and axis 1 receives intAccelR.
    ''' </summary>
    Private Sub subResetWheels(ByRef byteProfile As Byte, ByRef intAccelL As Integer, ByRef intAccelR As Integer)
        subResetWheel(0, byteProfile, intAccelL)
        subResetWheel(1, byteProfile, intAccelR)
    End Sub
    ''' <summary>
    ''' A full reset happens only from rest. When the bot is already moving, only the acceleration
    ''' and deceleration are rewritten, so a running profile is not interrupted.
    ''' </summary>
    Public Sub subResetWheel(ByRef byteWheel As Byte, ByRef byteProfile As Byte, ByRef intAcceleration As Integer)
        Const TOP As String = ">>>>>> subResetWheel: "
        Const FILL As String = "                   "

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== subResetWheel: START " & CStr(byteWheel))

        If Not tmiMoveInfo.boolBotIsMoving Then
            ftnSendER1_CommandTop(4, byteWheel, classPilotSet.Reset, 0, 0, 0, 0, 0, 0, 0)
            ftnSendER1_CommandTop(6, byteWheel, classPilotSet.SetLimitSwitchMode, 0, 0, 0, 0, 0, 0, 0)
            ftnSendER1_CommandTop(6, byteWheel, classPilotSet.SetProfileMode, 0, byteProfile, 0, 0, 0, 0, 0)
            ' Sends opcode 19 with four literal data bytes as part of the reset-from-rest
            ' sequence.
            ftnSendER1_CommandTop(8, byteWheel, 19, 3, 41, 10, &HBB, 0, 0, 0)
        End If
        ' Sends the value big-endian as four bytes. For 245, the bytes are 0, 0, 0, 245.
        ' Deceleration on the next line gets the same value, so each wheel ramps up and down at
        ' the same rate.
        ftnSendER1_CommandTop(8, byteWheel, classPilotSet.SetAcceleration, CByte(intAcceleration >> 24), CByte(intAcceleration >> 16 And &HFF), CByte((intAcceleration And 65535) >> 8), CByte(intAcceleration And &HFF), 0, 0, 0)
        ftnSendER1_CommandTop(8, byteWheel, classPilotSet.SetDeceleration, CByte(intAcceleration >> 24), CByte(intAcceleration >> 16 And &HFF), CByte((intAcceleration And 65535) >> 8), CByte(intAcceleration And &HFF), 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Parameter order differs from the arguments: intStepsL goes to axis 0 and intStepsR to axis
    ''' 1, and the velocities follow the same L = axis 0 rule. Callers pass the steps R-first but
    ''' the velocities L-first.
    ''' </summary>
    Public Sub subMoveCommand(ByVal intStepsR As Integer, ByVal intStepsL As Integer, ByVal intVelocityL As Integer, ByVal intVelocityR As Integer)
        '*********************************************************************************************************************
        'ER1

        Const TOP As String = ">>>>>> subMoveCommand: "
        Const FILL As String = "                      "

        '***** Recalculate move info and limit SPEEDS
        If boolDebugER1IF Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & "  === subMoveCommand: START")
        ' The moving state is captured before ftnSetMoveInfo and subRecalculateBotSpeeds run. Both
        ' later branches depend on whether the bot was moving when this call began.
        Dim boolMove As Boolean = tmiMoveInfo.boolBotIsMoving

        ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True, sngBotLinearVelocityPlanned)
        subRecalculateBotSpeeds()

        ' From rest: motion-complete mode is set to commanded on both axes, the event status is
        ' reset, and motor power is set. intPowerMoving is a percent scaled to 32768, so 50 gives
        ' 16384.
        If Not boolMove Then
            ftnSendER1_CommandTop(6, 0, classPilotSet.SetMotionCompleteMode, 0, 0, 0, 0, 0, 0, 0)
            ftnSendER1_CommandTop(6, 1, classPilotSet.SetMotionCompleteMode, 0, 0, 0, 0, 0, 0, 0)
            ftnSendER1_CommandTop(6, 0, classPilotSet.ResetEventStatus, 255, 254, 0, 0, 0, 0, 0)
            ftnSendER1_CommandTop(6, 1, classPilotSet.ResetEventStatus, 255, 254, 0, 0, 0, 0, 0)
            subSetPower(CInt(intPowerMoving * 32768 / 100))

        Else
            ' While already moving, each axis's actual position is set to 0, so the new target
            ' positions count from where the wheels are now.
            ftnSendER1_CommandTop(8, 0, classPilotSet.SetActualPostion, 0, 0, 0, 0, 0, 0, 0)
            ftnSendER1_CommandTop(8, 1, classPilotSet.SetActualPostion, 0, 0, 0, 0, 0, 0, 0)

        End If


        ' Targets are split big-endian into four bytes. For example, 56714 (&HDD8A) becomes 0, 0,
        ' &HDD, &H8A, and -1 becomes four &HFF bytes because the shifts keep the sign and the
        ' masks keep the low byte.
        ftnSendER1_CommandTop(8, 0, classPilotSet.SetPosition, CByte((intStepsL >> 24) And &HFF), CByte(intStepsL >> 16 And &HFF), CByte((intStepsL And 65535) >> 8), CByte(intStepsL And &HFF), 0, 0, 0)
        ftnSendER1_CommandTop(8, 1, classPilotSet.SetPosition, CByte((intStepsR >> 24) And &HFF), CByte(intStepsR >> 16 And &HFF), CByte((intStepsR And 65535) >> 8), CByte(intStepsR And &HFF), 0, 0, 0)
        subSetWheelVelocity(intVelocityL, intVelocityR)

        ' subUpdateAll is what starts motion: the positions and velocities sent above have no
        ' effect on the wheels until this call.
        subUpdateAll() 'Start moving!

        ' Resetting the pose to the starting pose and clearing the in-progress flag lets
        ' ftnGetPoseFromOdometry dead-reckon from the start using live encoder counts.
        tbpBotPose = tbpStartingPosePlanned
        tmiMoveInfo.boolMoveCommandInProgress = False

        If Not boolMove Then

            ' Blocks the caller, polling every 45 ms, until the moving flag clears or a shutdown
            ' or stop is requested. The flag must be cleared elsewhere or this loop never ends.
            Do While tmiMoveInfo.boolBotIsMoving And boolShutDown = False And boolStop = False
                subWait_ms(45)
            Loop
            subUpdateAll()
            ' After a move from rest, the planned linear velocity goes back to the maximum before
            ' speeds are recalculated.
            sngBotLinearVelocityPlanned = sngBotLinearVelocityMax
            subRecalculateBotSpeeds()
        End If
        If boolDebugER1IF Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & "  //////////////////////////////// subMoveCommand: END  boolCourseCorrection = " & boolMove)

    End Sub

    ''' <summary>
    ''' Formats the odometry pose as "OK x y orientation", using each value's default string form.
    ''' </summary>
    Private Function ftnGetPoseFromOdometryTop() As String
        Const TOP As String = ">>>>>> ftnGetPoseFromOdometryTop: "
        Const FILL As String = "                                "

        Dim tbpNewBotPose As typeBotPose

        tbpNewBotPose = ftnGetPoseFromOdometry()
        Return "OK " & tbpNewBotPose.Location.X.ToString & " " & tbpNewBotPose.Location.Y.ToString & " " & CStr(tbpNewBotPose.Orientation)

    End Function

    Private Function ftnGetPoseFromOdometry() As typeBotPose
        '*********************************************************************************************************************
        '"ftnGetPoseFromOdometry"
        '
        '    Calculate location and orientation of bot as result of latest odometry
        '
        '*********************************************************************************************************************
        'ER1


        Const TOP As String = ">>>>>> ftnGetPoseFromOdometry: "
        Const FILL As String = "                              "
        Const EPS As Single = 0.001

        Dim sngCms0, sngCms1 As Single
        Dim sngAverageCms As Single
        Dim sngAngleTraveled As Single
        Dim sngDistanceFromStart As Single

        '****Get the latest odometry
        ftnGetPoseFromOdometry = tbpBotPose

        ' Falls through to the Case Else below for any move type other than TURN, FWD or CURVE,
        ' including HALT, and returns the stored pose.
        If Not tmiMoveInfo.boolMoveCommandInProgress Then 'If in the middle of a command, then tbpBotPose is already the destination pose, so don't change it
            With ftnGetMoveInfo()
                subGetRawOdometryER1(sngCms0, sngCms1) 'output is in cms
                Select Case .tomTypeOfMove
                    Case TypeOfMove.TURN
                        ' Adds the two wheels' arcs and converts to degrees, inverting
                        ' ftnMoveTurn's formula: a 90 degree turn puts π·sep/4 on each wheel, and
                        ' the sum times 180/(sep·π) gives back 90.
                        sngAngleTraveled = ftnHysterisesCorrectedAngle((sngCms0 + sngCms1) * 180 / sngBotWheelSeparation / Math.PI)
                        ftnGetPoseFromOdometry = ftnTurnDR(.tbpStartingPose, sngAngleTraveled, False)

                    Case TypeOfMove.FWD
                        ' Averages the opposite-signed wheel distances, so a forward move of 33 cm
                        ' reads about 33 and a reverse move reads about -33.
                        sngAverageCms = (sngCms0 - sngCms1) / 2
                        sngDistanceFromStart = ftnHysterisesCorrectedDistance(ftnCmToInches(sngAverageCms))
                        ftnGetPoseFromOdometry = ftnFwdDR(.tbpStartingPose, sngDistanceFromStart, False)
                    Case TypeOfMove.CURVE
                        sngAverageCms = (sngCms0 - sngCms1) / 2
                        sngDistanceFromStart = ftnHysterisesCorrectedDistance(ftnCmToInches(sngAverageCms))
                        ' Unlike the other cases, the curve estimate also uses the target pose and
                        ' passes True as the last argument.
                        ftnGetPoseFromOdometry = ftnCurve_DR(.tbpStartingPose, sngDistanceFromStart, .tbpTargetPose, True)
                    Case Else
                        ftnGetPoseFromOdometry = tbpBotPose

                End Select
            End With
        End If
    End Function

    ''' <summary>
    ''' Reads commanded (profile) positions rather than encoder positions, so the result follows the
    ''' planned trajectory. Only axis 0 is queried during a TURN or FWD move.
    ''' </summary>
    Public Sub subGetRawOdometryER1(ByRef sngCms0 As Single, ByRef sngCms1 As Single)
        '*********************************************************************************************************************
        'ER1
        Const TOP As String = ">>>>>> subGetRawOdometryER1: "
        Const FILL As String = "                            "

        'NOTE: for sngCms0 & sngCms1, + is left forward, - is reverse

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== subGetRawOdometryER1: START")

        sngCms0 = ftnStepsToCms(CInt(ftnSendER1_CommandTop(4, 0, classPilotSet.GetCommandedPosition, 0, 0, 0, 0, 0, 0, 4)))
        If tmiMoveInfo.boolBotIsMoving Then
            If tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN Then
                ' During a turn both wheels carry the same signed count, so axis 0 is copied;
                ' during FWD it is copied with its sign flipped.
                sngCms1 = sngCms0
            ElseIf tmiMoveInfo.tomTypeOfMove = TypeOfMove.CURVE Then
                sngCms1 = ftnStepsToCms(CInt(ftnSendER1_CommandTop(4, 1, classPilotSet.GetCommandedPosition, 0, 0, 0, 0, 0, 0, 4)))
            Else
                sngCms1 = -sngCms0
            End If
        Else 'not moving
            sngCms1 = ftnStepsToCms(CInt(ftnSendER1_CommandTop(4, 1, classPilotSet.GetCommandedPosition, 0, 0, 0, 0, 0, 0, 4)))
        End If
        If boolDebugOdometry Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & " subGetRawOdometryER1:  sngCms0 raw       = " & CStr(sngCms0) & ":   sngCms1 raw      = " & sngCms1)

    End Sub

    ''' <summary>
    ''' Reverses ftnMoveFwd's padding by moving the distance one inch toward zero, clamped at zero:
    ''' 13 gives 12, -13 gives -12, and 0.4 gives 0. Zero itself takes the second branch and stays
    ''' 0.
    ''' </summary>
    Public Function ftnHysterisesCorrectedDistance(ByRef sngDistanceFromStart As Single) As Single

        'REM jump by constER1FwdHysterises up or down
        If tmiMoveInfo.boolCourseCorrection Then
            Return sngDistanceFromStart
        Else
            Return If(sngDistanceFromStart > 0, CType(Math.Max(0, sngDistanceFromStart - constER1FwdHysterises), Single), CType(Math.Min(0, sngDistanceFromStart + constER1FwdHysterises), Single))
        End If
    End Function

    ''' <summary>
    ''' Reverses ftnMoveTurn's padding. A commanded 92 gives 92 - 0.5 - 92/60 ≈ 89.97, close to but
    ''' not exactly 90, because the fudge term is computed on the padded angle. Magnitudes under 0.5
    ''' give 0.
    ''' </summary>
    Public Function ftnHysterisesCorrectedAngle(ByRef sngAngleTraveled As Single) As Single
        'REM  turn HAS constER1TurnHysterises
        If tmiMoveInfo.boolCourseCorrection Then Return sngAngleTraveled
        If Math.Abs(sngAngleTraveled) < constER1TurnHysterises Then Return 0.0
        If sngAngleTraveled > 0 Then
            Return CType(Math.Max(0, sngAngleTraveled - constER1TurnHysterises - sngAngleTraveled / sngTurnFudgeFactor), Single)
        Else
            Return CType(Math.Min(0, sngAngleTraveled + constER1TurnHysterises - sngAngleTraveled / sngTurnFudgeFactor), Single)
        End If
    End Function

    ''' <summary>
    ''' Returns "7" when the bumper switches are disabled, and also when the three bits read 0 or
    ''' all three are set. Otherwise it returns the 3-bit value as "1" to "6".
    ''' </summary>
    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String
        '*****************************************************************************************************************************************************
        'ER1

        Const TOP As String = ">>>>>> ftnGetBumper: "
        Const FILL As String = "                     "

        Dim bytBumiperBinary As Byte 'Value of the 3 bits of interest
        Dim strResult As String = "7"

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnGetBumper: START")

        If boolEnableBumperSwitches_ER1 Then
            ' Reads the I/O word on axis 0 and keeps only its low three bits.
            bytBumiperBinary = CByte(ftnSendER1_CommandTop(6, 0, classPilotSet.ReadIO, 0, 0, 0, 0, 0, 0, 2) And 7)
            If bytBumiperBinary = 0 Then
                strResult = "7"
            Else
                strResult = bytBumiperBinary.ToString
            End If
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' The parameter hides the module-level value of the same name, so the percent chosen by
    ''' ftnER1_Command is the one applied.
    ''' </summary>
    Private Function ftnStop(ByVal strParsedText() As String, ByVal intPowerStopped As Integer) As String

        Const TOP As String = ">>>>>> ftnStop: "
        Const FILL As String = "                "
        Const COMMAND_INPUT_RESPONSE As String = "OK"

        Dim strResult As String = COMMAND_INPUT_RESPONSE

        If boolDebugER1IF Then frmDebug.subWriteLogs(" === ftnStop: START")
        ' The move info is snapshotted before HALT is recorded, so the 1 s wait below happens only
        ' if the wheels were moving when the stop arrived.
        Dim typeMoveInfoPresent As typeMoveInfo = ftnGetMoveInfo()
        ' Sends a stop mode and zero motor command to both axes. These buffered values take effect
        ' at the subUpdateAll that follows.
        ftnSendER1_CommandTop(6, 0, classPilotSet.SetStopMode, 0, 1, 0, 0, 0, 0, 0)
        ftnSendER1_CommandTop(6, 1, classPilotSet.SetStopMode, 0, 1, 0, 0, 0, 0, 0)
        ftnSendER1_CommandTop(6, 1, classPilotSet.SetMotorCommand, 0, 0, 0, 0, 0, 0, 0)
        ftnSendER1_CommandTop(6, 0, classPilotSet.SetMotorCommand, 0, 0, 0, 0, 0, 0, 0)

        ' HALT is recorded with the in-progress flag True during the stop sequence, which makes
        ' ftnMoving and ftnGetBattery answer from cached state. The flag is cleared at the end of
        ' the method.
        ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True, tmiMoveInfo.sngBotLinearVelocity)

        subUpdateAll()
        If typeMoveInfoPresent.boolBotIsMoving Then subWait_ms(1000)

        ' The stopped power percent is scaled like the moving one: 100 gives 32768. A second
        ' Update applies it.
        subSetPower(CInt(intPowerStopped * 32768 / 100))
        subUpdateAll()
        ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, tmiMoveInfo.sngBotLinearVelocity)
        Return strResult

    End Function

    ''' <summary>
    ''' Returns a display string such as "Bot: 12.0V", not a bare number, and updates
    ''' strStatusBotVoltage and sngBotBatteryVoltage as side effects.
    ''' </summary>
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        'Reads the main power voltage from analog channel 7 of wheel 1
        '************************
        Const TOP As String = ">>>>>> ftnGetBattery: "
        Const FILL As String = "                    "
        Const ERROR_RESPONSE As String = "   ??   "

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnGetBattery: START")

        ' During a move command, the controller is not queried; the last measured voltage is
        ' reformatted instead.
        If tmiMoveInfo.boolMoveCommandInProgress Then

            strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"

        Else

            ' The raw reading is scaled by 16.4/65536, so a raw value of 48000 gives about 12.0 V.
            ' A zero reading is retried once after 15 ms before being treated as an error.
            sngBotBatteryVoltage = CSng(Val(ftnSendER1_CommandTop(6, 1, classPilotSet.ReadAnalog, 0, 7, 0, 0, 0, 0, 2)) / 65536 * 16.4)
            If sngBotBatteryVoltage = 0.0 Then
                System.Threading.Thread.Sleep(15)
                sngBotBatteryVoltage = CSng(Val(ftnSendER1_CommandTop(6, 1, classPilotSet.ReadAnalog, 0, 7, 0, 0, 0, 0, 2)) / 65536 * 16.4)
            End If

            If sngBotBatteryVoltage = 0.0 Then
                strStatusBotVoltage = ERROR_RESPONSE
                If boolBotConnected Then
                    ftnER1_Command("play phrase 'No power'")
                End If
            Else

                strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"

            End If

        End If

        Return strStatusBotVoltage

    End Function

    ''' <summary>
    ''' Reads each channel listed from the third word onward and appends the raw values after "OK ".
    ''' Because an extra space is added before each value, "input analog 3 9" yields "OK  v3 v9".
    ''' </summary>
    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String

        '*******************************

        Const TOP As String = ">>>>>> ftnGetAnalog: "
        Const FILL As String = "                   "
        Const COMMAND_INPUT_RESPONSE As String = "OK "
        Dim strResult As String = COMMAND_INPUT_RESPONSE

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnGetAnalog: START")

        For i As Integer = 2 To UBound(strParsedText)
            ' A channel word whose value falls outside 0 to 255 makes this Byte conversion throw.
            Dim bytChannel As [Byte] = CType(Val(strParsedText(i)), [Byte])
            If bytChannel < 8 Then 'analog inputs
                strResult &= " " & ftnSendER1_CommandTop(6, 0, classPilotSet.ReadAnalog, 0, bytChannel, 0, 0, 0, 0, 2).ToString
            Else
                ' Channels 8 and up map to axis 1, so channel 9 reads channel 1 on axis 1.
                strResult &= " " & ftnSendER1_CommandTop(6, 1, classPilotSet.ReadAnalog, 0, CType(bytChannel - 8, Byte), 0, 0, 0, 0, 2).ToString
            End If
        Next

        Return strResult

    End Function

    ''' <summary>
    ''' Passes the whole command string to subSpeak and always answers "OK".
    ''' </summary>
    Private Function ftnSpeak(ByVal strCommand As String) As String
        Const COMMAND_INPUT_RESPONSE As String = "OK"

        subSpeak(strCommand)
        Return COMMAND_INPUT_RESPONSE

    End Function

    ''' <summary>
    ''' Sends each velocity big-endian as four bytes: the left value to axis 0 and the right value
    ''' to axis 1. For 1250 (&amp;H4E2) the bytes are 0, 0, 4, &amp;HE2.
    ''' </summary>
    Public Sub subSetWheelVelocity(ByRef intVelocityL As UInteger, ByRef intVelocityR As UInteger)

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== subSetWheelVelocity: START")
        ftnSendER1_CommandTop(8, 0, classPilotSet.SetVelocity, CByte(intVelocityL >> 24), CByte(intVelocityL >> 16 And &HFFUI), CByte((intVelocityL And &HFFFFUI) >> 8), CByte(intVelocityL And &HFFUI), 0, 0, 0)
        ftnSendER1_CommandTop(8, 1, classPilotSet.SetVelocity, CByte(intVelocityR >> 24), CByte(intVelocityR >> 16 And &HFFUI), CByte((intVelocityR And &HFFFFUI) >> 8), CByte(intVelocityR And &HFFUI), 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Sends the same 16-bit power value, high byte then low byte, to axis 1 and then axis 0. For
    ''' 16384 the bytes are 64 and 0.
    ''' </summary>
    Public Sub subSetPower(ByRef intPower As Integer)

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== subSetPower: START")
        ftnSendER1_CommandTop(6, 1, classPilotSet.SetMotorCommand, CByte(intPower >> 8), CByte(intPower And 255), 0, 0, 0, 0, 0)
        ftnSendER1_CommandTop(6, 0, classPilotSet.SetMotorCommand, CByte(intPower >> 8), CByte(intPower And 255), 0, 0, 0, 0, 0)
    End Sub
    Public Sub subUpdateAll()
        'Activates all the command buffers simultaneously.

        If boolDebugER1IF Then frmDebug.subWriteLogs("=== subUpdateAll: START")
        ' Axis 1 is updated before axis 0, so the two wheels start one command apart.
        ftnSendER1_CommandTop(4, 1, classPilotSet.Update, 0, 0, 0, 0, 0, 0, 0)
        ftnSendER1_CommandTop(4, 0, classPilotSet.Update, 0, 0, 0, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Rounds to the nearest count: 10 cm gives 10 × 53760 / 31.3 ≈ 17175.7, which becomes 17176,
    ''' and 31.3 cm gives exactly 53760.
    ''' </summary>
    Public Function ftnCmsToSteps(ByRef sngCms As Single) As Integer
        Return CInt(sngCms * ER1Metrics.CountsPerRev / ER1Metrics.WheelPer)

    End Function
    ''' <summary>
    ''' Inverse of ftnCmsToSteps: 53760 steps gives 31.3 cm. Round trips can differ by up to one
    ''' step's worth of distance, about 0.0006 cm.
    ''' </summary>
    Public Function ftnStepsToCms(ByRef intSteps As Integer) As Single
        'see also ftnCmsToSteps
        Return CSng(intSteps * ER1Metrics.WheelPer / ER1Metrics.CountsPerRev)

    End Function


End Module
End Namespace
