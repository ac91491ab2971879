Option Strict Off
Option Explicit On

Imports System.Threading
Namespace TorreRio
Module modIF_ER1_Rcc_Top
    'ER1 Read Sensor commands
    'pose                   x y heading timestamp: space separated numbers with and OK or ERROR
    'position               x y z timestamp: space separated numbers with and OK or ERROR
    'bumper                 sonar-label sonar-label ... - space separated list of sonars and binary values with and OK or ERROR
    'moving                 true | false
    'input digital          0-1023 0-1023 0-1023 0-1023 0-1023 : 5 digital input values (0 or 1) with OK or ERROR
    'input analog           0-1023 0-1023 0-1023 0-1023 0-1023 : 5 values (0 to 1023) for analog ports
    'input analog 15        0-65536: 0 to 480 - voltage value.  410 = 12 volts, 680 = 20 volts
    'input analog #         0-1023: voltage value coming back from a Trossen arm.  410 = 12 volts, 680 = 20 volts

    'Set commands
    'servo #.# #.#           left-throttle right-throttle
    'headlight #.#           0, 1.0, .5 etc

    'GET ~ 2 ms with Get setup for a reply


    ' GET COMMANDS --------------------------------------------------------------------------------------------------------------------

    Private tmoLastOdometry(3) As typeMapOffset

    Public Function ftnER1_SocketCommand(ByRef strCommand As String) As String
        'Purpose: Parse the socket commmand and issue the related commands to the ER1 

        'Entry: strCommand = Socket command with OK to return

        'Exit:  Returns sonar or error information
        '       "OK 1 4.1 4.5 1.6 5.3 1.2 5.2 ..." - "OK " followed by space delimmited list of sonar labels
        'Exit:  Returns voltage or error information.  HEX values
        '       "OK 000 413": "OK " followed by space delimmited HEX values - first thee or first bit of each value returned
        '       "OK 00 00 00 00 39": "OK " folloged by a space-delimmited list of HEX values for last 5 digital input ports
        'Exit:  Returns error description 
        '       "OK Forward not completed": Successful GET command completion
        '       "Error: 'move straight fast' not recognized":  Command not recognized error descriptionml

        'Declarations 
        Dim strResult As String
        Dim strParsedText() As String

        strResult = ""

        Try

            ' Split on single spaces, so doubled spaces produce empty tokens.
            strParsedText = strCommand.Split(" ")
            'Only the play command is passed on while movement is simulated
            If boolSimulatedMovement And strParsedText(0) <> "play" Then
                ' While movement is simulated, every command except play returns an empty string.
                Exit Try
            End If

            Select Case strParsedText(0)
                Case "move"
                    If boolStop Then
                        ' Moves are dropped while boolStop is set, returning an empty string.
                        Exit Try
                    Else
                        strResult = ftnMoveCommand(strParsedText, strCommand)
                    End If
                Case "battery"
                    strResult = ftnGetBattery(strParsedText, strCommand)
                Case "input"
                    ' "input" without a subcommand, or with an unknown one, returns an empty
                    ' string.
                    If UBound(strParsedText) > 0 Then
                        If strParsedText(1) = "analog" Then
                            strResult = ftnGetAnalog(strParsedText, strCommand)
                        ElseIf strParsedText(1) = "digital" Then
                            ' The digital byte is returned in decimal, not hex.
                            strResult = CStr(ftnGetDigital())
                        End If
                    End If
                Case "play"
                    strResult = ftnSpeak(strCommand)
                Case "pose"
                    strResult = ftnGetPoseFromOdometryTop(strParsedText)
                Case "moving"
                    strResult = ftnMoving()
                Case "bumper"
                    strResult = ftnGetBumper(strParsedText, strCommand)
                Case "set"
                    strResult = ftnSet(strParsedText, strCommand)
                Case "stop"
                    strResult = ftnStop(strParsedText, strCommand)
                ' Unlisted commands go to the robot unchanged, with a 1500 ms wait for "OK".
                Case Else
                    'Try for anything else
                    strResult = ftnER1_SocketCommunicate(strCommand, "OK", 1500)
            End Select

        Catch ex As Exception
            ' On any exception the result stays the empty string.
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_SocketCommand " & ex.ToString)
        End Try

        Return strResult

    End Function

    Public Function ftnMoving() As String
        'Purpose:   Throttles > 0 at bot shoulder or very fast movement
        '               tmoRawOdometry = point 9999,9999 until first valid point is returned.  This is different than '
        '               clsPortCombined.vb for robots with arms where any encoder (wheels, shoulder, elbow, hand) can return 9999,9999
        'Return:    "True" or "False"

        'DIM variables

        Dim tmoRawOdometry As typeMapOffset
        Dim strResult As String

        Try

            tmoRawOdometry = ftnGetRawOdometryTop()

            ' Turns are judged by heading alone. This returns before the history shift below, so
            ' odometry samples are not recorded during a turn.
            If tomTypeOfMovePlanned = TypeOfMove.TURN Then
                If ftnAngleDifference(tbpBotPose.Orientation, tmiMoveInfo.tbpTargetPose.Orientation) Then
                    Return "True"
                Else
                    Return "False"
                End If
            End If

            ' A 9999 axis means no position came back, so the moving flag decides. Otherwise the
            ' new reading is compared with tmoLastOdometry(2), the reading taken three calls
            ' earlier, so any change within that window counts as moving.
            If tmoRawOdometry.X = 9999 Or tmoRawOdometry.Y = 9999 Then
                If tmiMoveInfo.boolBotIsMoving Then
                    strResult = "True"
                Else
                    strResult = "False"
                End If
            ElseIf tmoRawOdometry.X <> tmoLastOdometry(2).X Or tmoRawOdometry.Y <> tmoLastOdometry(2).Y Then
                If boolDebugOdometry And Not tmiMoveInfo.boolBotIsMoving Then
                    frmDebug.subWriteLogs("&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&& ftnMoving:  Moving ")
                End If
                strResult = "True"
            Else
                strResult = "False"
            End If

            'Use the last odometry if ER1 didn't return a position
            If tmoRawOdometry.X = 9999 Or tmoRawOdometry.Y = 9999 Then
                ' Reuse the last good reading so a 9999 never enters the history.
                tmoRawOdometry = tmoLastOdometry(0)
            End If

            'Setup to check movement in the next iteration
            tmoLastOdometry(2) = tmoLastOdometry(1)
            ' Index 0 is the latest reading, 1 the one before, 2 the one before that. The copies
            ' run oldest first so no value is overwritten before it is moved.
            tmoLastOdometry(1) = tmoLastOdometry(0)
            tmoLastOdometry(0) = tmoRawOdometry
        Catch ex As Exception
            strResult = "False"
            frmDebug.subWriteLogs(" EXCEPTION in ftnMoving " & ex.ToString)

        End Try

        Return strResult

    End Function

    Private Function ftnMoveCommand(ByRef strParsedText() As String, strCommand As String) As String

        'Dim 
        Dim strResult As String = "OK"
        Dim sngCurveHypotenuse As Single
        Dim boolBotIsMoving As Boolean
        Dim intCount As Integer

        Try
            ' Captured before the move is sent. If the bot was already moving, the wait loop below
            ' is skipped and the call returns at once.
            boolBotIsMoving = tmiMoveInfo.boolBotIsMoving  ' Used later to detect when bot has stopped moving.
            ' For a curve, tokens 2 and 4 are combined. sqrt(a^2+b^2)/cos(atan(b/a)) reduces to
            ' (a^2+b^2)/a for positive a, so 3 and 4 give 5/0.6 = 8.33. Non-numeric tokens read as
            ' 0 through Val.
            If tomTypeOfMovePlanned = TypeOfMove.CURVE Then
                'Update command if necessary

                sngCurveHypotenuse = CSng(Math.Sqrt(CSng(Val(strParsedText(2))) ^ 2 + CSng(Val(strParsedText(4))) ^ 2) / Math.Cos(Math.Atan(CSng(Val(strParsedText(4))) / CSng(Val(strParsedText(2))))))
            Else  'Straight move or backup
                sngCurveHypotenuse = CSng(Val(strParsedText(1)))
            End If

            If tomTypeOfMovePlanned = TypeOfMove.TURN Then
                If sngCurveHypotenuse > 0 Then
                    ' Turn overshoot: 4 plus a thirtieth of the amount, so 90 becomes 97.
                    sngCurveHypotenuse += 4 + sngCurveHypotenuse / 30
                Else
                    sngCurveHypotenuse -= 4 - sngCurveHypotenuse / 30
                End If

                ' The command is rebuilt from the adjusted amount and token 2 only. strCommand is
                ' ByVal here, so the caller's text is unchanged.
                strCommand = "move " & sngCurveHypotenuse & " " & strParsedText(2)

            ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Then
                If sngCurveHypotenuse > 0 Then
                    'Put a minimum move forward so the bot crawls forward and not only turns 
                    sngCurveHypotenuse += modUtilities.ftnInchesToMapUnits(1)
                Else
                    ' A backup is lengthened by a third of an inch in map units.
                    sngCurveHypotenuse -= modUtilities.ftnInchesToMapUnits(0.33333)
                End If
                strCommand = "move " & sngCurveHypotenuse & " " & strParsedText(2)
            ElseIf tomTypeOfMovePlanned = TypeOfMove.CURVE Then

            End If

            ' The reply is ignored, and this function returns "OK" unless an exception occurs.
            Call ftnER1_SocketCommunicate(strCommand, "OK", 1000)

            ' The last three flags follow the order listed in ftnStop: moving, move command
            ' received, finalize called.
            Call modUtilities.ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True, True, False)

            'Don't return until the bot stops moving
            Do While Not boolBotIsMoving And tmiMoveInfo.boolBotIsMoving
                ' Blocks the caller in 50 ms steps until another path clears boolBotIsMoving.
                ' There is no timeout.
                System.Threading.Thread.Sleep(50)
            Loop


        Catch ex As Exception
            strResult = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnMoveCommand " & ex.ToString)
            frmDebug.subWriteLogs("           strCommand =  " & strCommand)
            frmDebug.subWriteLogs("           tmiMoveInfo.tomTypeOfMove =  " & tmiMoveInfo.tomTypeOfMove.ToString)
            For intCount = 0 To UBound(strParsedText)
                frmDebug.subWriteLogs(intCount & "           strParsedText =  " & strParsedText(intCount))
            Next

        End Try

        Return strResult

    End Function

    Private Function ftnGetPoseFromOdometryTop(strParsedText() As String) As String

        'Entry:  strParsedText() - not yet implemented 
        'Exit:   Result
        'Dim

        Dim tbpBotPose As typeBotPose

        Try

            tbpBotPose = ftnGetPoseFromOdometry()


            ' Only X, Y and heading are returned, without a timestamp.
            ftnGetPoseFromOdometryTop = "OK " & tbpBotPose.Location.X.ToString() & " " & tbpBotPose.Location.Y.ToString() & " " & tbpBotPose.Orientation.ToString

            If boolDebugOdometry Then
                frmDebug.subWriteLogs("     ---------   ftnGetPoseFromOdometryTop:  = " & ftnGetPoseFromOdometryTop)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetPoseFromOdometryTop " & ex.ToString)
            Return "ERROR"

        End Try

    End Function

    Private Function ftnGetPoseFromOdometry() As typeBotPose
        Dim trvOdometryVector As typeRangeVector
        ' Starts from the global pose, so an exception returns the last known pose.
        Dim tbpBotPose As typeBotPose = modPublicDeclarations.tbpBotPose
        Try
            ' These locals shadow the module-level move info and raw odometry.
            Dim tmiMoveInfo As typeMoveInfo = ftnGetMoveInfo()
            Dim tmoRawOdometry As typeMapOffset = ftnGetRawOdometryTop()
            Dim sngTotalDistance As Single

            If tmiMoveInfo.tomTypeOfMove = TypeOfMove.FWD Then

                ' This distance has no sign. The direction comes from the commanded distance on
                ' the next lines.
                sngTotalDistance = ftnDistanceBetweenLocations(tmiMoveInfo.tmoStartingOdometry, tmoRawOdometry)
                trvOdometryVector.sngRange = ftnCmToMapUnits(sngTotalDistance)
                'Back up if the target distance is negative
                sngTotalDistance = ftnDistanceCommanded(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose)
                If sngTotalDistance < 0 Then trvOdometryVector.sngRange = -trvOdometryVector.sngRange
                ' The heading is the current global orientation, not the heading at the start of
                ' the move.
                trvOdometryVector.sngAngle = modPublicDeclarations.tbpBotPose.Orientation
                tbpBotPose.Location = ftnLocationFromLocation(tmiMoveInfo.tbpStartingPose.Location, trvOdometryVector.sngAngle, trvOdometryVector.sngRange)

                If boolDebugOdometry Then
                    frmDebug.subWriteLogs("     ---------   ftnGetPoseFromOdometry:  tmoStartingOdometry = " & tmiMoveInfo.tmoStartingOdometry.X & ", " & tmiMoveInfo.tmoStartingOdometry.Y)
                    frmDebug.subWriteLogs("     ---------   ftnGetPoseFromOdometry:  tmoRawOdometry = " & tmoRawOdometry.X & "," & tmoRawOdometry.Y)
                    frmDebug.subWriteLogs("     ---------   ftnGetPoseFromOdometry:  trvOdometryVector = " & trvOdometryVector.sngRange & " at " & trvOdometryVector.sngAngle)
                    frmDebug.subWriteShortPose("     ---------   ftnGetPoseFromOdometry:  tmiMoveInfo.tbpStartingPose : ", tmiMoveInfo.tbpStartingPose)
                    frmDebug.subWriteShortPose("     ---------   ftnGetPoseFromOdometry:  ftnGetPoseFromOdometry = ", tbpBotPose)
                End If

                If boolDebugCC Then
                    strDebug &= " ftnGetPoseFromOdometry: tmoRawOdometry = " & tmoRawOdometry.X & ", " & tmoRawOdometry.Y & vbCrLf
                End If

                tbpBotPose = ftnValidatePose(tbpBotPose, modPublicDeclarations.tbpBotPose, True, Not tmiMoveInfo.boolBotIsMoving, "Odometry")

            Else
                ' Moves other than forward are dead-reckoned from the global pose.
                tbpBotPose = ftnLocalizeUsingDeadReckoning(modPublicDeclarations.tbpBotPose, 0, True)
            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetPoseFromOdometry")

        End Try

        Return tbpBotPose

    End Function

    Public Function ftnGetRawOdometryER1Socket() As typeMapOffset
        'Purpose:   Retrieve the x,y position of the bot from the Current1 platform firmware
        'Entry:     
        'Exit:      ftnGetRawOdometry=  Location of the shoulder relative to the starting encoder values.  Shoulder location at startup is the origin.

        'Dim:
        Dim strResult As String
        Dim strParsedSensorData() As String

        Try
            'Single call to get odometry
            strResult = ftnSendCommand("position")
            ' The three 9999 tokens and a trailing empty token are appended, so the reply itself
            ' must split into exactly six tokens to reach the UBound of 9 checked below. Any other
            ' field count is treated as a failed read.
            strResult &= " 9999 9999 9999 "

            strParsedSensorData = strResult.Split(" ")
            If UBound(strParsedSensorData) = 9 And InStr(strResult, "OK") <> 0 And InStr(strResult, "ERROR") = 0 Then
                ftnGetRawOdometryER1Socket.X = CSng(Val(strParsedSensorData(1)))
                ftnGetRawOdometryER1Socket.Y = CSng(Val(strParsedSensorData(2)))
                ' A 9999 on either axis marks degraded odometry. Only a read without it records
                ' the valid-odometry flag through ftnSetMoveInfo.
                If ftnGetRawOdometryER1Socket.X <> 9999 And ftnGetRawOdometryER1Socket.Y <> 9999 Then
                    'Valid odometry
                    Call modUtilities.ftnSetMoveInfo(tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, tmiMoveInfo.boolBotIsMoving, False, True)
                Else  'degrated odomentry. Assume some movement has started or stopped
                End If

            Else
                If boolDebugOdometry Then
                    frmDebug.subWriteLogs(Now() & " ftnGetRawOdometry ERROR:  " & strResult)
                End If
                ' 9999 on X and Y is the no-reading marker that ftnMoving tests for.
                ftnGetRawOdometryER1Socket.X = 9999
                ftnGetRawOdometryER1Socket.Y = 9999
            End If


        Catch ex As Exception
            ftnGetRawOdometryER1Socket.X = 9999
            ftnGetRawOdometryER1Socket.Y = 9999
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetRawOdometryER1Socket " & ex.ToString)
        End Try

    End Function

    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String
        'Purpose
        'Disabling bumper switches due to real time problems reading th serial port. mask by 1, 2, or 3


        ftnGetBumper = "7" 'Prevent motion.  Return 7 so the avoid() method turns right by 90 degrees but doesn't go left.
        Dim bytDigital As Byte


        Try
            If boolEnableBumperSwitches_ER1 Then
                ' Only the low three bits are kept. A failed digital read returns &HFF, which
                ' masks to 7, as does a zero reading.
                bytDigital = ftnGetDigital() And 7
                If bytDigital = 0 Then
                    ftnGetBumper = "7"
                Else
                    ftnGetBumper = bytDigital.ToString
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetBumper")
        End Try

    End Function

    Private Function ftnStop(ByVal strParsedText() As String, ByVal strCommand As String) As String
        'Purpose:   Stop the bot
        'Entry:     strCommand = "stop"
        'Exit:      


        Try
            ftnStop = ftnER1_SocketCommunicate(strCommand, "OK", 1000)

            'Don't set tmiMoveInfo.tomTypeOfMove to TypeOfMove.STOP.  
            'Don't clear  tmiMoveInfo.tmoStartingOdometry.  tmoStartingOdometry is set to the current location by the map when a target is selected for the next move
            'Don't clear tmiMoveInfo.tbpStartingPose.  it is still correct 

            'tmiMoveInfo.boolBotIsMoving   The bot isn't moving
            'tmiMoveInfo.boolMoveCommandReceivedOK,  ER1 will be sending this answer, not JaVaDa.vb
            'tmiMoveInfo.boolFinalizeMoveTopCalled  ER1 will be sending this answer, not JaVaDa.vb
            Call modUtilities.ftnSetMoveInfo(tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, False, False, False)

        Catch ex As Exception
            ftnStop = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnStop")
        End Try

    End Function

    ' SET COMMANDS --------------------------------------------------------------------------------------------------------------------
    Private Function ftnSet(ByRef strParsedText() As String, ByRef strCommand As String) As String

        Try

            ftnSet = ftnER1_SocketCommunicate(strCommand, "OK", 1000)

        Catch ex As Exception
            ftnSet = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnSet")
        End Try

    End Function

    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        'Purpose:     Returns the ER1 battery voltate on an analog port or digital port via latency(digital port continuous read) timing checks
        'Entry:     strCommand =  
        'Exit:     

        Dim sngBatteryVoltageOrDigital As Integer = 0
        Dim strResult As String
        Try

            'System health checks use battery power to determin of the board power, if any, is on
            If Not tmiMoveInfo.boolBotIsMoving Then
                ' Read only while stopped. A moving bot gets the cached status text.
                strResult = ftnER1_SocketCommunicate("input analog 15", "OK", 1100)
                strParsedText = strResult.Split(" ")

                If UBound(strParsedText) >= 1 And strParsedText(0) = "OK" Then
                    If Val(strParsedText(1)) > 0 Then
                        ' Raw counts over 65536 scaled to 16.4 V, so 45000 gives about 11.3 V. A
                        ' zero reading keeps the previous voltage.
                        sngBotBatteryVoltage = CSng((Val(strParsedText(1)) / (2 ^ 16)) * 16.4)
                    End If
                    strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                ElseIf strParsedText(0) = "Error:" Or sngBotBatteryVoltage = 0 Then
                    sngBotBatteryVoltage = 0
                    strStatusBotVoltage = "   ??   "
                End If
            End If
            ftnGetBattery = strStatusBotVoltage
            If ftnGetBattery = "   ??   " Then 'Tell the user the bot needs to be plugged in
                ' Routed back through ftnER1_SocketCommand, so mute, PC voice and simulation rules
                ' apply to the warning.
                Call ftnER1_SocketCommand("play phrase 'No power'")
            End If

            ' BatteryLifePercent is a 0 to 1 fraction, so it is scaled to a percentage.
            sngLaptopBatteryPercent = Int(SystemInformation.PowerStatus.BatteryLifePercent * 100)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetBattery")
            ftnGetBattery = ""
        End Try

    End Function

    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String
        'Purpose:     Returns all five analog input ports
        'Entry:     strCommand =  
        'Exit:      

        Dim intCount        As Integer
        Dim sngResult As Integer = 0
        Dim strResult As String
        ftnGetAnalog = ""

        Try

            ' A reply not starting with "OK" gives an empty result.
            strResult = ftnER1_SocketCommunicate(strCommand, "OK", 1500)
            strParsedText = strResult.Split(" ")
            If strParsedText(0) = "OK" Then
                If UBound(strParsedText) >= 1 Then
                    sngResult = 0
                    For intCount = 1 To UBound(strParsedText)
                        If Not strParsedText(intCount) Is Nothing And Not strParsedText(intCount) = "" Then
                            ' sngResult is not reset per token, so an empty token repeats the
                            ' previous value: "OK 12  40" yields "12 12 40 ".
                            sngResult = CInt(Int(Val(strParsedText(intCount))))
                        End If
                        'Concatenate all analog readings
                        ftnGetAnalog &= sngResult.ToString & " "
                    Next
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetAnalog")
        End Try

    End Function

    Private Function ftnGetDigital() As Byte
        'Entry:     "input digital" is sent to the ER1

        Dim strResult As String
        Dim strParsedText() As String

        Try
            ' &HFF is the failure value and stays in place if parsing throws.
            ftnGetDigital = &HFF
            strResult = ftnER1_SocketCommunicate("input digital", "OK f", 1500)
            strGetDigital = strResult
            strParsedText = strResult.Split(" ")
            ' Exactly four tokens are required. Token 1 is read as hex, and a zero value leaves
            ' &HFF, so zero and failure look the same to callers.
            If UBound(strParsedText) = 3 Then
                If strParsedText(0) = "OK" Then
                    If Val("&H" & strParsedText(1)) > 0 Then
                        ftnGetDigital = CByte(Val("&H" & strParsedText(1)))
                    End If
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetDigital")
        End Try

    End Function

    Private Function ftnSpeak(ByVal strCommand As String) As String
        Dim strParsedText() As String

        Try
            ftnSpeak = "OK"
            strParsedText = strCommand.Split(" ")

            ' Mute reports success without speaking.
            If boolMute Then
                ftnSpeak = "OK"
                Exit Try
            End If
            If Not boolPCVoice Then
                'Speak on the bot speaker
                If InStr(strCommand, "phraseA") Then
                    ' "phraseA" is rewritten only for the bot speaker. The PC voice gets the text
                    ' unchanged.
                    strCommand = strCommand.Replace("phraseA", "phrase")
                End If
                ' The event wait allows 1500 ms plus 650 ms per token after "play". "play phrase
                ' 'No power'" has UBound 3, giving 3450 ms. Both replies are joined into the
                ' result.
                ftnSpeak = ftnER1_SocketCommunicate(strCommand, "OK", 1000) & ftnER1_SocketCommunicate("events", "play done", CInt(1500 + UBound(strParsedText) * 650))
            Else
                'Speak via the PC sound card
                subSpeak(strCommand)
            End If

        Catch ex As Exception
            ftnSpeak = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnSpeak")
        End Try

    End Function

End Module
End Namespace
