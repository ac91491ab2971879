Imports System.IO.Ports.SerialPort
Imports System.Threading
Imports System.Math
Imports System.Convert
Imports System.Net.Sockets
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace TorreRio
Module modIF_BotTop

    ''' <summary>
    ''' Holds the last raw ER1 reply and is shared by the battery, analog and digital reads.
    ''' </summary>
    Private strRecv As String
    Public strGetDigital As String = ""

    Public Function ftnSendCommand(ByVal strCommand As String) As String
        '*** Find out what class of function the command belongs to and call it

        Dim strText As String = strCommand
        Dim strParsedText() As String

        Dim strArgument(0) As Char
        strArgument(0) = " "
        ' This splits on single spaces, so a double space makes an empty token and shifts every
        ' later index the handlers read.
        strParsedText = strText.Split(strArgument)

        Dim strReturn As String = ""

        ' Cleared before dispatch and set again after the Try, so it ends up True even when the
        ' command threw.
        boolSend_Complete = False
        Try
            ' Speech is handled below for every bot. Other commands go to the selected bot's own
            ' interface: the Hero, the GBot, or the ER1's motor board when the ER1 is not reached
            ' over TCP. In simulation only "play" gets through, so every other command returns ""
            ' without touching the bot, but speech still works.
            If strParsedText(0) <> "play" And boolHeroSelected Then
                strReturn = ftnHeroCommand(strCommand)
            ElseIf strParsedText(0) <> "play" And boolGBotSelected Then
                strReturn = ftnGBot_Command(strCommand)
            ElseIf strParsedText(0) <> "play" And boolER1Selected And Not classER1Client.Connected Then
                strReturn = ftnER1_Command(strCommand)
            ElseIf Not boolSimulatedMovement Or strParsedText(0) = "play" Then
                Select Case strParsedText(0)

                    Case "move"
                        If Not boolStop Then
                            strReturn = ftnMoveCommand(strParsedText, strCommand)
                        End If

                    Case "battery"
                        strReturn = ftnGetBattery(strParsedText, strCommand)

                    Case "input"
                        If UBound(strParsedText) > 0 Then
                            If strParsedText(1) = "analog" Then
                                strReturn = ftnGetAnalog(strParsedText, strCommand)
                            ElseIf strParsedText(1) = "digital" Then
                                strReturn = ftnGetDigital()
                            End If
                        End If

                    Case "play"
                        strReturn = ftnSpeak(strCommand)

                    Case "position"
                        strReturn = ftnGetPosition(strParsedText, strCommand)

                    ' The background monitor's questions stay off the RCC, whose replies would mix
                    ' with those of the move's wait: "moving" is answered from the move recorded
                    ' here, and "pose" gets no answer (no odometry pose is reckoned here).
                    Case "moving"
                        strReturn = CStr(tmiMoveInfo.boolBotIsMoving)

                    Case "pose"

                    Case "bumper"
                        strReturn = ftnGetBumper(strParsedText, strCommand)

                    Case "set"
                        strReturn = ftnSet(strParsedText, strCommand)

                    Case "stop"
                        strReturn = ftnStop(strParsedText, strCommand)

                    ' Unknown verbs go out unchanged. ER1 waits up to 1500 ms for "OK", RoboRealm
                    ' does not wait, and with neither selected the result is "".
                    Case Else  'Assume it's a RoboRealm Command
                        If boolER1Selected Then
                            strReturn = ftnER1_Communicate(strCommand, "OK", 1500)
                        ElseIf boolRoboRealmBotSelected Then
                            strReturn = ftnTransmitRR(strCommand, "", 0)
                        End If

                End Select
            End If

        Catch oEx As Exception
            subBotComError(strCommand, oEx)
        End Try

        boolSend_Complete = True

        ' In simulation every command takes at least one extra second, which stands in for the
        ' time a real move would take.
        If boolSimulatedMovement Then Call subWait(1000)

        Return strReturn
    End Function

    Private Function ftnMoveCommand(ByVal strParsedText() As String, ByVal strCommand As String) As String
        '*** strCommand is already set = "move/turn ..."

        Dim strReturn As String = "OK"
        Dim bWasMoving As Boolean
        Dim sngDistance As Single
        Dim sngMoveTime As Single

        Try
            bWasMoving = boolBotIsMoving

            If strTypeOfMove = "XY" Then
                ' The tokens at index 2 and 4 are the X and Y parts. For X=3, Y=4 this gives 5.
                sngDistance = Sqrt(CSng(Val(strParsedText(2))) ^ 2 + CSng(Val(strParsedText(4))) ^ 2)
            Else                '*** For all other moves only 1 parameter to be parsed
                sngDistance = CSng(Val(strParsedText(1)))
            End If

            If boolRoboRealmBotSelected Then
                If boolEnableLocalizationWhileMoving Or boolEnableMidCourseCorrection Then
                    Call subStartImageRecognition()
                End If
                timeMoveCommandSent = Now
                ControlRRBot(sngDistance, strTypeOfMove)
                ' The RoboRealm move returns "OK" at once and does not wait for the move to
                ' finish.
                Return strReturn
            End If

            '*** When using HD-1 Bot
            If boolER1Selected Then
                If strTypeOfMove = "Turn" Then
                    ' Timeout example: 90 at an angular velocity of 45 gives 5000 ms, plus the
                    ' start delay, plus 4000 ms.
                    sngMoveTime = Abs(sngDistance / sngBotAngularVelocity * 2500.0F) + sngStartOfMoveDelay + 4000.0F 'Includes post move pause
                    ' Adds 3 in the direction of the turn, so the magnitude grows by 3. A distance
                    ' of zero falls into the negative branch and becomes -3.
                    If sngDistance > 0 Then
                        sngDistance += 3
                    Else
                        sngDistance += -3
                    End If
                    ' Rebuilt with the adjusted distance, so the command needs a third token.
                    ' Without it the index error is only logged and the caller still receives
                    ' "OK".
                    strCommand = "move " & sngDistance & " " & strParsedText(2)
                ElseIf strTypeOfMove = "Fwd" Then
                    sngMoveTime = (Abs(ftnMapUnitsToInches(sngDistance) / (sngBotLinearVelocity * 2.54) * 2200) + sngStartOfMoveDelay + 5000) '*** Empirically determined
                    ' Forward moves are lengthened by 1 inch and backward moves by a third of an
                    ' inch, in map units.
                    If sngDistance > 0 Then
                        sngDistance += ftnInchesToMapUnits(1)
                    Else
                        sngDistance -= ftnInchesToMapUnits(0.33333)
                    End If
                    strCommand = "move " & sngDistance & " " & strParsedText(2)
                ElseIf strTypeOfMove = "XY" Then
                    ' XY speed is capped at 30 and given a 15000 ms margin. The XY command is not
                    ' rebuilt, so the original text is sent.
                    sngMoveTime = (Abs(ftnMapUnitsToInches(sngDistance) / (Min(sngBotLinearVelocity, 30) * 2.54) * 2200) + sngStartOfMoveDelay + 15000) '*** Empirically determined
                End If

                Call ftnER1_Communicate(strCommand, "OK", 1000)

                ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True, sngBotLinearVelocityPlanned)
                timeMoveCommandSent = Now

                ' If the bot is already moving, events are polled without waiting. Only a fresh
                ' move blocks for up to sngMoveTime for "move done", and only a fresh move starts
                ' recognition.
                If bWasMoving Then
                    strReturn = ftnER1_Communicate("events", "", 0)
                Else
                    If boolEnableLocalizationWhileMoving Or boolEnableMidCourseCorrection Then
                        Call subStartImageRecognition()
                    End If
                    strReturn = ftnER1_Communicate("events", "move done", CInt(sngMoveTime))
                    ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
                End If

            End If

        Catch oEx As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnMoveCommand")
        End Try

        Return strReturn
    End Function

    Private Function ftnGetPosition(ByVal strParsedText() As String, ByVal strCommand As String) As String
        '*** Estimate current bot position by dead reckoning or by image recognition depending on bot type

        Dim strReturn As String = "ERROR :"

        Try
            '***************************************************************
            '*** Get current bot position using image recognition
            '***************************************************************
            If boolRoboRealmBotSelected Then
                strReturn = "OK "
                strReturn &= tbpBotPose.Location.X.ToString
                strReturn &= " " & tbpBotPose.Location.Y.ToString
                Return strReturn
            End If

            '***************************************************************
            '*** If ER1 use dead reckoning to figure out position
            '***************************************************************
            If boolER1Selected Then
                Dim strPrompt As String = ftnER1_Communicate("position", vbCr, 1000)

                strParsedText = strPrompt.Split(Chr(Asc(" ")))

                ' A good reply has exactly six tokens. Tokens 1 and 2 are in cm. Any other reply
                ' is returned as "ERROR :" followed by the raw text.
                If UBound(strParsedText) = 5 Then
                    If strParsedText(0) = "OK" Then
                        strReturn = "OK "
                        strReturn &= ftnCmToMapUnits(Val(strParsedText(1))).ToString
                        strReturn &= " " & ftnCmToMapUnits(Val(strParsedText(2))).ToString
                    Else
                        strReturn &= strPrompt
                    End If
                Else
                    strReturn &= strPrompt
                End If
            End If

        Catch oEx As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetPosition")
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' The bot stands free at start, so bumper switches that read as pressed then are not wired
    ''' and are switched off.
    ''' </summary>
    Public Sub subDetectBumperSwitchEnable()
        Dim strBumper As String = ftnSendCommand("bumper")
        If boolEnableBumperSwitches_ER1 And strBumper <> "" And strBumper <> "7" Then
            boolEnableBumperSwitches_ER1 = False
            frmDebug.subWriteLogs(" subDetectBumperSwitchEnable: bumper switches read " & strBumper & " at rest and are disabled")
        End If
    End Sub

    Private Function ftnGetBumper(ByVal strParsedText() As String, ByVal strCommand As String) As String
        '*** Get state of bumper switches
        Dim strReturn As String = ""

        Try
            If boolRoboRealmBotSelected Then
                '*** Not implemented
                Return strReturn
            End If

            '*** When using HD-1 Bot
            If boolER1Selected Then
                ' Only the low three bits are kept. A reading of 0 is reported as "7". When
                ' ftnGetDigital falls back to 255, the masked value is also 7.
                Dim bytDigital As Byte = ftnGetDigital() And &H7
                If bytDigital = 0 Then
                    strReturn = "7"
                Else
                    strReturn = bytDigital.ToString
                End If
            End If
        Catch oEx As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetBumper")
        End Try

        Return strReturn
    End Function

    Private Function ftnStop(ByVal strParsedText() As String, ByVal strCommand As String) As String
        On Error Resume Next
        '*** Stop bot

        ftnStop = ""

        '*****************************************************
        '***************** RoboRealm Bot *********************
        '*****************************************************
        If boolRoboRealmBotSelected Then
            '*** Move very short distance to stop Bot
            Call ControlRRBot(0.0, "Fwd")
            Exit Function
        End If

        '*** When using HD-1 Bot
        If boolER1Selected Then
            ftnStop = ftnER1_Communicate(strCommand, "OK", 1000)
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
        End If
    End Function

    Private Function ftnSet(ByVal strParsedText() As String, ByVal strCommand As String) As String
        On Error Resume Next
        '*** Change command variables

        ftnSet = ""

        '*****************************************************
        '***************** RoboRealm Bot *********************
        '*****************************************************
        If boolRoboRealmBotSelected Then
            ' For RoboRealm, set does nothing and returns "".
            Exit Function
        End If

        '*** When using HD-1 Bot
        If boolER1Selected Then
            ftnSet = ftnER1_Communicate(strCommand, "OK", 1000)
        End If
    End Function

    Private Function ftnGetBattery(ByVal strParsedText() As String, ByVal strCommand As String) As String
        '*** Get battery voltage of desired subsystem

        Dim intPercent As Integer

        Try
            intPercent = 0

            '****************************************************************************
            '****************        RoboRealm   Bot    *************************************
            '****************************************************************************
            If boolRoboRealmBotSelected Then
                ' The RoboRealm reading runs 0..127 and maps to 0..12.5 V. For example, 120 gives
                ' 11.81 V, then int(61.5) = 61 %, which rounds down to 60 %.
                sngBotBatteryVoltage = CSng(Val(ftnGetVariableFromRR("battery"))) / 127 * 12.5
                intPercent = Int(100 * (sngBotBatteryVoltage - 11.35) / 0.75)  'Adjust depending on your battery technology
                If intPercent > 100 Then intPercent = 100
                If intPercent < 0 Then intPercent = 0
                intPercent = intPercent \ 20 * 20
                ' The status text is only written when on the form's thread.
                If Not frmTorreRioTop.InvokeRequired Then
                    strStatusBotVoltage = "Bot: " & intPercent.ToString & "%"
                End If
                ' This skips the ER1 read but still falls through to the laptop battery and
                ' display update.
                GoTo 25
            End If

            '*************************************************************************************
            '*************************************************************************************
            '******************* E R - O N E    B O T   *********************************
            '*************************************************************************************
            '*************************************************************************************
            If boolER1Selected And Not boolBotIsMoving Then  '*** Don't interfere with move completion processing
                strRecv = ftnER1_Communicate("input analog 15", "OK", 1100)   'To set up initial battery reading
                strParsedText = strRecv.Split(Chr(Asc(" ")))
                If UBound(strParsedText) >= 1 And strParsedText(0) = "OK" Then
                    ' A 16-bit reading scaled to 16.4 V, so 49152 gives 12.3 V. A zero reading
                    ' keeps the last voltage.
                    If Val(strParsedText(1)) > 0.0 Then sngBotBatteryVoltage = CSng(Val(strParsedText(1)) / 2 ^ 16 * 16.4)
                    strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                ElseIf strParsedText(0) = "Error:" Or sngBotBatteryVoltage = 0.0 Then
                    sngBotBatteryVoltage = 0.0
                    strStatusBotVoltage = "   ??   "
                End If
            End If
25:
            ftnGetBattery = strStatusBotVoltage
            ' This is a nested ftnSendCommand, which sets boolSend_Complete True before the outer
            ' command has finished. The check only matches the exact padded text set above.
            If ftnGetBattery = "   ??   " Then Call ftnSendCommand("play phrase 'No power'")

            ' BatteryLifePercent is a fraction, and it is scaled to 0..100 here.
            sngLaptopBatteryPercent = ftnLaptopBatteryPercent()

            Call frmTorreRioTop.subUpdateStatusLine()

        Catch oEx As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetBattery")
            ftnGetBattery = ""
        End Try
    End Function


    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByVal strCommand As String) As String
        '*** Read a specified analog input port.  The bot does not like this being asked too often.

        Dim strReturn As String = ""
        Dim i As Integer

        Try
            intAnalogReading = 0

            If boolER1Selected Then
                strRecv = ftnER1_Communicate(strCommand, "OK", 1500)
                strParsedText = strRecv.Split(Chr(Asc(" ")))
                If strParsedText(0) = "OK" AndAlso UBound(strParsedText) >= 1 Then
                    intAnalogReading = 0
                    ' An empty token repeats the previous value in the output, because
                    ' intAnalogReading is not reset inside the loop. The result ends with a
                    ' trailing space.
                    For i = 1 To UBound(strParsedText)
                        If strParsedText(i) IsNot Nothing And strParsedText(i) <> "" Then
                            intAnalogReading = ToInt32(ToDouble(strParsedText(i)))
                        End If
                        strReturn &= intAnalogReading.ToString & " "
                    Next
                End If
            End If

        Catch oEx As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetAnalog")
        End Try

        Return strReturn
    End Function

    Public Function ftnGetDigital() As Byte
        On Error Resume Next
        '*** Read the digital input port.

        Dim strReturnDig() As String
        ' The string converts to 255. That value is kept when no ER1 is selected, when the reply
        ' is not "OK", or when the hex value is too large for a Byte, since errors are resumed.
        ftnGetDigital = "&Hff"

        If boolER1Selected Then
            strRecv = ftnER1_Communicate("input digital", "OK f", 1500)
            strGetDigital = strRecv
            strReturnDig = strRecv.Split(Chr(Asc(" ")))
            If UBound(strReturnDig) >= 1 Then
                If strReturnDig(0) = "OK" Then
                    ' The second token is hex, so "OK 3f" returns 63.
                    ftnGetDigital = CByte(Val("&H" & strReturnDig(1)))
                End If
            End If
        End If

    End Function

    Private Function ftnSpeak(ByVal strCommand As String) As String
        '*** Speak a phrase through the bot or through the PC's voice
        Dim strParsedText() As String

        Try
            '*** Parse the input text so that we know which command is being issued
            Dim strText As String = strCommand
            Dim strArgument() As Char = {" "}
            strParsedText = strText.Split(strArgument)

            ' The Else branch covers no ER1, mute, or PC voice. When muted it returns "OK" without
            ' speaking.
            If boolER1Selected And Not boolMute And Not boolPCVoice Then
                '*** Transmit the command received
                If boolMute Then
                    Return ("OK")
                End If

                If InStr(strCommand, "phraseA") Then
                    strCommand = strCommand.Replace("phraseA", "phrase")  '*** Switch to a format that the ER1 understands
                End If

                ftnSpeak = ftnER1_Communicate(strCommand, "OK", 1000)
                ' The wait grows by 650 ms per extra token. For example, "play phrase 'hello
                ' world'" allows 1500 + 3*650 = 3450 ms.
                ftnSpeak &= ftnER1_Communicate("events", "play done", 1500 + (UBound(strParsedText) * 650))
            Else
                '*** Automatic switch to onboard voice if in simulation mode)
                subSpeak(strCommand)
                Return ("OK")
            End If

        Catch oEx As Exception
            ftnSpeak = ""
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnSpeak")
        End Try
    End Function

    ''' <summary>
    ''' Speaks a "play phrase '...'" command through the PC's voice, unless muted.
    ''' </summary>
    Public Sub subSpeak(ByVal strCommand As String)
        Dim objReader As Speech.Synthesis.SpeechSynthesizer
        Try
                If Not boolMute Then
                    objReader = New Speech.Synthesis.SpeechSynthesizer

                    ' phraseA is spoken asynchronously and returns at once, while phrase blocks
                    ' until speech ends. The phraseA prefix must be stripped here, since the other
                    ' branch would leave a stray "A".
                    If InStr(strCommand, "phraseA") Then
                        strCommand = strCommand.Replace("play phraseA", "")
                        strCommand = strCommand.Replace("'", "")
                        objReader.SpeakAsync(strCommand)
                    Else
                        strCommand = strCommand.Replace("play phrase", "")
                        strCommand = strCommand.Replace("'", "")
                        objReader.Speak(strCommand)
                    End If

                End If
        Catch oEx As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subSpeak")
        End Try
    End Sub

    Private Sub subBotComError(ByVal strCommand As String, ByVal oEX As Exception)
        On Error Resume Next
        '*** Write out a message regarding the inability to communicate with the bot

        frmDebug.subWriteLogs(Color.Red, " SocketException While Sending: " & strCommand & ".    Error Message Received: " & oEX.Message)
        frmDebug.subWriteLogs(Color.Red, "  ")
        frmDebug.subWriteLogs(Color.Red, "  ----------------Stack Trace-------------------")
        frmDebug.subWriteLogs(Color.Red, Environment.StackTrace)
        frmDebug.subWriteLogs(Color.Red, "  ")

        If Not boolSlam Then
            Call frmTorreRioTop.subGuiUpdate()
        End If

        '*** Stop ER1 by PING timeout
        If boolER1Selected Then
            ' Blocks the calling thread for 2 s after any ER1 error.
            Thread.Sleep(2000)
            frmDebug.subWriteLogs(Color.Red, "   Driving terminated due to Bot communication error.")
        End If
    End Sub

End Module
End Namespace
