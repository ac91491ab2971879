' Turns text commands such as "move 12", "pose" or "stop" into Hero command strings, sends them
' through ftnHero_Communicate, and returns the reply or a status as text. ftnHeroCommand splits
' the command and picks a handler. A move is wrapped in ftnSetMoveInfo calls, then sent as a timed
' drive command, then polled with "GV" until the reply contains "GotAHero" or a deadline passes.
' The same module also downloads an S19 file line by line with a progress bar, and sweeps the
' sonar head to fill trvScanVectors. Flags shared with the rest of the program, such as boolStop,
' boolShutDown and boolDebugHero, decide whether each step runs or logs.
Option Strict On
Option Explicit On
Imports System.IO.Ports
Imports System.Threading
Imports System.IO
Namespace TorreRio
Module modIF_Hero_Top

    ''' <summary>
    ''' The command is split on single spaces and the first token picks the handler. An empty
    ''' command splits to one empty token and goes to Case Else. Exceptions are logged and whatever
    ''' strReturn holds at that point is returned.
    ''' </summary>
    Public Function ftnHeroCommand(ByRef strCommand As String) As String
        ' strCommand is of the form "Command parameters"
        Dim strReturn As String = ""

        Try

            Dim strParsedText() As String = strCommand.Split(" "c)


            ' While shutting down or simulating movement, no command reaches the robot and the
            ' caller gets an empty string.
            If boolShutDown = True Then Return strReturn
            If boolSimulatedMovement = True Then Return strReturn
            Select Case strParsedText(0)

                Case "move"
                    ' A move is refused while boolStop is set, so no new motion starts after a
                    ' stop request; "stop" itself is still dispatched.
                    If boolStop = True Then Return strReturn
                    strReturn = ftnMoveCommand(strParsedText, strCommand)
                Case "battery"
                    strReturn = ftnGetBattery(strParsedText, strCommand)
                Case "input"
                    ' A bare "input" has no second token, so indexing it would throw. An "input"
                    ' whose second token is neither analog nor digital also ends with an empty
                    ' reply.
                    If UBound(strParsedText) = 0 Then Return strReturn
                    If strParsedText(1) = "analog" Then
                        strReturn = ftnGetAnalog(strParsedText, strCommand)
                        Return strReturn
                    End If

                    If strParsedText(1) = "digital" Then
                        strReturn = CStr(ftnGetDigital())
                        Return strReturn
                    End If


                Case "pose"
                    strReturn = ftnGetPose(strParsedText)
                Case "moving"
                    strReturn = ftnMoving()
                Case "bumper"
                    strReturn = ftnGetBumper(strParsedText, strCommand)
                Case "set"
                    strReturn = ftnSet(strParsedText, strCommand)
                Case "stop"
                    strReturn = ftnStop(strParsedText, strCommand)
                ' Any unrecognised verb is sent to the robot unchanged, waiting up to 30000 ms for
                ' the ">" prompt.
                Case Else
                    '  NOTE:  ftnHero_Communicate calls only the Hero_communicate functions; it does NOT call this ftnHeroCommand
                    strReturn = ftnHero_Communicate(strCommand, ">", 30000)
            End Select

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnHeroCommand :  " & ex.ToString)
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Reports the shared moving flag as the text "True" or "False", and falls back to "False" if
    ''' reading it fails.
    ''' </summary>
    Public Function ftnMoving() As String
        Try
            If tmiMoveInfo.boolBotIsMoving = True Then
                ftnMoving = "True"
            Else
                ftnMoving = "False"
            End If
        Catch ex As Exception
            ftnMoving = "False"
            frmDebug.subWriteLogs(" EXCEPTION in ftnMoving :  " & ex.ToString)
        End Try

    End Function
    ''' <summary>
    ''' The kind of move comes from the planned globals (tomTypeOfMovePlanned), not from the command
    ''' text. Only the first parameter is used, as an extent through Val, so non-numeric text
    ''' becomes 0. If the parameter is missing, the exception is logged with every token and "OK" is
    ''' still returned.
    ''' </summary>
    Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String
        ' Command set is of the form "move parameters"
        ' sets up the movement (turn or fwd), then calls the movement function
        Dim strReturn As String = "OK"

        Try
            Dim sngMoveExtent As Single = CSng(Val(strParsedText(1)))
            ' The move info is recorded with the fourth argument True before any motor command,
            ' and recorded again with False once the turn or drive returns. If the planned type is
            ' neither TURN nor FWD, nothing is sent and "OK" is returned.
            Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True, sngBotLinearVelocityPlanned)
            If tomTypeOfMovePlanned = TypeOfMove.TURN Then
                '  Move "bracketing"
                strReturn = ftnHeroTurn(sngMoveExtent)
            ElseIf (tomTypeOfMovePlanned = TypeOfMove.FWD) Then
                strReturn = ftnHeroFwd(sngMoveExtent)
            End If
            Call ftnSetMoveInfo(tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, False, sngBotLinearVelocityPlanned)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnMoveCommand :  " & ex.ToString)
            For i = 0 To UBound(strParsedText)
                frmDebug.subWriteLogs(i & " strParsedText " & strParsedText(i))
            Next
        End Try
        Return strReturn
    End Function
    Public Function ftnHeroTurn(ByRef sngTurnAngle As Single) As String
        '  sngTurnAngle is in degrees; positive = right,  negative = left
        '  return value:  the response to the turn command, or an error condition (specified in the return value string)
        '  NOTE:  intTurnrate is roughly 7.5 degrees per second
        Dim strReturn As String = ""

        Try

            ' Duration in whole units: a 90 degree turn gives 90 * 0.1624 = 14.6, which rounds to
            ' 15.
            Dim intTurnTime As Integer = CInt(Math.Abs(sngTurnAngle) * 0.1624)

            ' A non-negative angle sends one setup command and a negative angle another, each
            ' allowed 80000 ms. The steering bias then shortens one direction and lengthens the
            ' other: with a bias of 2, a 15 right turn becomes CInt(15 * 0.75) = 11 and a 15 left
            ' turn becomes CInt(15 * 1.25) = 19.
            If sngTurnAngle >= 0 Then
                Call ftnHero_Communicate("GMC3E800", ">", 80000)
                intTurnTime = CInt(intTurnTime * (1 - (sngSteeringBiasOffsetCorrection / 8)))

            Else
                Call ftnHero_Communicate("GMC3EC93", ">", 80000)
                intTurnTime = CInt(intTurnTime * (1 + (sngSteeringBiasOffsetCorrection / 8)))
            End If
            ' The drive command needs at least two hex digits, so 15 becomes "F" then "0F",
            ' sending "GMD3080F".
            Dim intTurnTimeHex = Hex(intTurnTime)
            If Len(intTurnTimeHex) < 2 Then intTurnTimeHex = "0" + intTurnTimeHex
            ' The deadline and the command timeout are both 10 s plus 1 s per duration unit, so 15
            ' units allows 25000 ms.
            Dim dtmStopTime As Date = Now.AddMilliseconds(10000 + intTurnTime * 1000)
            strReturn = ftnHero_Communicate("GMD308" + intTurnTimeHex, ">", 10000 + intTurnTime * 1000)
            ' Sends "GV" about every 200 ms, each with a 1 s timeout, until a reply contains
            ' "GotAHero" or the deadline passes. Reaching the deadline is not reported as an
            ' error.
            While ((InStr(ftnHero_Communicate("GV", ">", 1000), "GotAHero") = 0) And (Now < dtmStopTime))
                Thread.Sleep(200)
                If boolDebugHero = True Then Call frmDebug.subWriteLogs(" Glitch ")
            End While


            ' Once the motion ends, a HALT is recorded at the current pose, used as both start and
            ' target.
            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, tmiMoveInfo.sngBotLinearVelocity)
            If boolDebugHero = True Then frmDebug.subWriteLogs(" ftnHeroTurn End ")

        Catch ex As Exception
            strReturn = " COM ERROR"
            frmDebug.subWriteLogs(" EXCEPTION in ftnHeroTurn :  " & ex.ToString)
        End Try
        Return strReturn
    End Function
    Public Function ftnHeroFwd(ByVal sngFwdDistance As Single) As String
        '  NOTE:  intFwdRate is roughly 14.75 inches per second
        Dim strReturn As String = ""
        Try
            Dim dtmStopTime As Date
            Dim strFwdTime As String

            sngFwdDistance = sngFwdDistance
            ' The correction factor is distance / polynomial(distance), so the corrected distance
            ' is distance² / polynomial. For example, with x2 = 0, x1 = 0.5 and x0 = 0, a distance
            ' of 10 becomes 20.
            sngFwdDistance *= ftnFwdCorrectionFactor((sngFwdDistance))
            ' The corrected distance is scaled by 1.07 and rounded to a hex duration: 20 gives
            ' 21.4, then 21, then "15". Math.Round rounds halves to even.
            strFwdTime = Hex(Math.Round(Math.Abs(sngFwdDistance) * 1.07))
            If Len(strFwdTime) < 2 Then strFwdTime = "0" + strFwdTime

            Dim iSteeringCorrectionInHex As Integer, strSteeringCorrectionInHex As String
            ' Reads motor 6 and parses the whole reply as hexadecimal. A reply that is not pure
            ' hex throws, so no drive command is sent and " COM ERROR" is returned.
            Dim iDataCorrectionValue As Integer = CInt(Convert.ToInt32(ftnGetHeroPosition(6), 16))
            ' The steering target is 73 plus the bias; with no bias that is 73, written as "49". A
            ' reading below the target sends the "EC" form, a reading above sends the "E8" form,
            ' and an equal reading sends nothing.
            iSteeringCorrectionInHex = 73 + sngSteeringBiasOffsetCorrection
            strSteeringCorrectionInHex = Hex(iSteeringCorrectionInHex)

            If (iDataCorrectionValue < iSteeringCorrectionInHex) Then
                ftnHero_Communicate("GMC3EC" + strSteeringCorrectionInHex, ">", 40000)
            ElseIf (iDataCorrectionValue > iSteeringCorrectionInHex) Then
                ftnHero_Communicate("GMC3E8" + strSteeringCorrectionInHex, ">", 40000)
            End If

            ' The deadline uses the corrected distance, not the hex duration: 10 s plus 1 s per
            ' unit, so 20 allows 30 s.
            dtmStopTime = Now.AddMilliseconds(10000 + Math.Abs(sngFwdDistance) * 1000)

            ' The sign of the distance picks the forward (GMD308) or reverse (GMD30C) form; both
            ' send the same unsigned duration.
            If sngFwdDistance >= 0 Then
                strReturn = ftnHero_Communicate("GMD308" + strFwdTime, ">", CInt(10000 + sngFwdDistance * 1000))
            Else
                strReturn = ftnHero_Communicate("GMD30C" + strFwdTime, ">", CInt(10000 + Math.Abs(sngFwdDistance) * 1000))
            End If

            While ((InStr(ftnHero_Communicate("GV", ">", 1000), "GotAHero") = 0) And (Now < dtmStopTime))
                Thread.Sleep(200)
                If boolDebugHero = True Then Call frmDebug.subWriteLogs(" Glitch ")
            End While

            ' A short 100 ms pause comes before the HALT is recorded.
            subWait_ms(100)
            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, tmiMoveInfo.sngBotLinearVelocity)
            ' In debug mode, motor 8 is read only so that ftnGetHeroPosition logs it.
            If boolDebugHero = True Then
                Call ftnGetHeroPosition(8)
                Call frmDebug.subWriteLogs(" ftnHeroFwd End ")
            End If

        Catch ex As Exception
            ' The reply received so far is logged before it is replaced by the error text.
            frmDebug.subWriteLogs(" EXCEPTION in ftnHeroFwd :  " & ex.ToString)
            frmDebug.subWriteLogs("    sngFwdDistance =  " & CStr(sngFwdDistance))
            frmDebug.subWriteLogs("    ftnHeroFwd =  " & strReturn)
            strReturn = " COM ERROR"
        End Try

        Return strReturn

    End Function
    ''' <summary>
    ''' A zero denominator causes a floating-point division, which gives Infinity or NaN, not an
    ''' exception. So the fallback factor of 1 covers only other failures.
    ''' </summary>
    Public Function ftnFwdCorrectionFactor(ByRef sngDistance As Single) As Single
        Try
            Return CSng(sngDistance / (sngDistanceCorrectionCoeff_x2 * (sngDistance ^ 2) + sngDistanceCorrectionCoeff_x1 * (sngDistance) + sngDistanceCorrectionCoeff_x0))
        Catch ex As Exception
            ftnFwdCorrectionFactor = 1
            frmDebug.subWriteLogs(" EXCEPTION in ftnFwdCorrectionFactor :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' A HALT is recorded with the fourth argument True, then "GH" is sent and the code waits 500
    ''' ms. A HALT with False follows, so the planned-move state ends cleared. An exception returns
    ''' " COM ERROR " with its surrounding spaces.
    ''' </summary>
    Private Function ftnStop(ByVal strParsedText() As String, ByVal strCommand As String) As String
        ftnStop = ""
        Try
            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True, sngBotLinearVelocityPlanned)
            Call ftnHero_Communicate("GH", ">", 1000)
            Call subWait_ms(500)

            ftnStop = "OK"

            '  Now clear the planned move info
            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, sngBotLinearVelocityPlanned)

        Catch ex As Exception
            ftnStop = " COM ERROR "
            frmDebug.subWriteLogs(" EXCEPTION in ftnStop :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Sends "GP" followed by the motor number and returns the raw reply. Only an exception gives
    ''' "ERROR :".
    ''' </summary>
    Public Function ftnGetHeroPosition(ByVal intMotorNumber As Integer) As String
        's/b "OK xxxxxxxx" error return is "error"
        Dim strReturn As String = "ERROR :"
        Try

            strReturn = ftnHero_Communicate("GP" + intMotorNumber.ToString, ">", 1000)
            If boolDebugHero = True Then Call frmDebug.subWriteLogs(" Position for Motor " & (intMotorNumber) & " = " & strReturn)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetHeroPosition :  " & ex.ToString)
            strReturn = "ERROR :"
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' The reply is "OK X Y Orientation", separated by spaces, from a dead-reckoning update of
    ''' tbpBotPose. If the update throws, the stored pose is reported, still prefixed "OK".
    ''' </summary>
    Private Function ftnGetPose(ByVal strParsedText() As String) As String
        Dim strReturn As String = "ERROR :"
        Try
            Dim tbpTemp As typeBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)
            strReturn = "OK " & tbpTemp.Location.X.ToString & " " & tbpTemp.Location.Y.ToString & " " & CStr(tbpTemp.Orientation)
            If boolDebugOdometry = True Then frmDebug.subWriteLogs("     ---------   ftnGetPose:  = " & strReturn)
        Catch ex As Exception
            strReturn = "OK " & tbpBotPose.Location.X.ToString & " " & tbpBotPose.Location.Y.ToString & " " & CStr(tbpBotPose.Orientation)
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetPose :  " & ex.ToString)
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Always returns "7", whatever the command.
    ''' </summary>
    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String
        Dim strReturn As String = "7"
        Return strReturn
    End Function
    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Private Function ftnSet(ByRef strParsedText() As String, ByRef strCommand As String) As String
        Dim strReturn As String
        Try
            strReturn = ""
        Catch ex As Exception
            strReturn = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnSet :  " & ex.ToString)
        End Try
        Return strReturn
    End Function
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        '  This has not been implemented on Hero
        Dim strReturn As String
        Try
            ' The shared battery value is fixed at 12 and the status text "Bot: 12.0V" is both
            ' stored and returned.
            sngBotBatteryVoltage = 12
            strStatusBotVoltage = "Bot: 12.0V"
            strReturn = strStatusBotVoltage
            If strReturn = "   ??   " And (boolBotConnected = True) Then Call ftnHeroCommand("play phrase 'No power'")
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetBattery :  " & ex.ToString)
            strReturn = ""
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String
        Dim strReturn As String = ""
        Return strReturn
    End Function
    ''' <summary>
    ''' Always 255, which ftnHeroCommand turns into the text "255".
    ''' </summary>
    Private Function ftnGetDigital() As Byte
        Dim bytReturn As Byte
        Try
            bytReturn = CByte("&Hff")
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetDigital :  " & ex.ToString)
        End Try
        Return bytReturn
    End Function
    ''' <summary>
    ''' Returns "OK" whether or not speech runs; when boolMute is set subSpeak is skipped, and the
    ''' whole command string is otherwise passed on.
    ''' </summary>
    Private Function ftnSpeak(ByVal strCommand As String) As String
        Try
            ftnSpeak = "OK"
            Dim strTemp() As String
            strTemp = strCommand.Split(" "c)
            If boolMute = True Then
                ftnSpeak = "OK"
            Else
                Call subSpeak(strCommand)
            End If
        Catch ex As Exception
            ftnSpeak = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnSpeak :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' The file is looked up in the current directory. Lines are counted first so that progress can
    ''' be a percentage. If the file is missing, a message box appears and nothing is sent.
    ''' </summary>
    Public Sub subHeroS19Download()
        Try
            If Dir("GOTAHERO.S19") <> "" Then
                Dim intLineNumber As Integer = 0
                Dim intTotalLines As Integer
                Dim strLine As String = ""
                strStatusDriving = "Hero Downloading... "
                intTotalLines = ftnLineCount("GOTAHERO.S19")
                Using objReader As New System.IO.StreamReader("GOTAHERO.S19")
                frmTorreRioTop.pgbProgressBar1.Visible = True
                frmTorreRioTop.pgbProgressBar1.Value = 0
                While objReader.Peek <> -1
                    strLine = (objReader.ReadLine) & vbCrLf
                    If boolDebugHero = True Then frmDebug.subWriteLogs(strLine)
                    intLineNumber += 1
                    frmTorreRioTop.pgbProgressBar1.Value = CInt((intLineNumber) / intTotalLines * 100)
                    ftnHero_Communicate(strLine, "", 500)
                    subWait_ms(80)
                End While
                objReader.Close()
                End Using
                frmTorreRioTop.pgbProgressBar1.Visible = False
            Else
                MsgBox(" ERROR:  File GOTAHERO.S19 is missing")
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subHeroS19Download :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Counts lines until ReadLine returns Nothing; if the file cannot be opened, the exception is
    ''' logged and 0 is returned.
    ''' </summary>
    Public Function ftnLineCount(ByVal strFileName As String) As Integer
        Try
            ftnLineCount = 0
            Using objReader As New System.IO.StreamReader(strFileName)

            While (objReader.ReadLine IsNot Nothing)
                ftnLineCount = ftnLineCount + 1
            End While
            objReader.Close()
            End Using
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnLineCount :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' With a continuous scanner, only the head angle is reset and True is returned without
    ''' measuring. Otherwise the head is positioned, every stepped range is zeroed, and each beam
    ''' index from 0 to 639 (by intBeamStep) is measured. True is returned even when boolStop ends
    ''' the sweep early; an exception returns False.
    ''' </summary>
    Public Function ftnGetHeroScanVectors() As Boolean
        '  returns True if successful
        Try
            Dim intCounter As Integer
            Dim intSweepAngle As Integer
            Dim strSweepAngle As String
            Dim strCommand As String
            strStatusDriving = "Measuring Scan Vectors... "
            If classScanner.ftnContinuousChecked() Then
                intHeadAngle = 0 + intScanOffsetDegrees
                Return True
            End If

            intHeadAngle = CInt(trvScanVectors(0).sngAngle)
            Call ftnHero_Communicate("GMC3C800H", ">", 90000)
            ' initialize range values to 0 to get around some display glitches
            For intCounter = 0 To 639 Step intBeamStep
                trvScanVectors(intCounter).sngRange = 0
            Next

            For intCounter = 0 To 639 Step intBeamStep
                ' Each beam may block for a pause, and boolStop ends the sweep before any further
                ' head command is sent.
                Call subCheckForPause()

                strStatusDriving = "Measuring Scan Vectors: " & intCounter & " / " & intNumberOfBeams
                If boolStop = True Then Exit For
                If intCounter <> 0 Then
                    ' Maps the beam index onto a 0–194 command value: index 320 gives 97.15,
                    ' rounded to 97, written "61", sending "GMC3CC61". At index 0 the value keeps
                    ' its default of 0, giving "00".
                    intSweepAngle = CInt(intCounter * 194 / 639)
                End If

                strSweepAngle = Hex(intSweepAngle).ToString
                If Len(strSweepAngle) = 1 Then strSweepAngle = "0" & strSweepAngle

                strCommand = "GMC3CC" & strSweepAngle

                Call ftnHero_Communicate(strCommand, ">", 3000)
                intHeadAngle = CInt(trvScanVectors(intCounter).sngAngle)
                trvScanVectors(intCounter).sngRange = ftnGetHeroSonarRange()

            Next
            For intCounter = 0 To 639 Step intBeamStep
                If boolDebugHero = True Then frmDebug.subWriteLogs("======= ftnGetHeroScanVectors: " & intCounter & " Range = " & trvScanVectors(intCounter).sngRange & " at " & trvScanVectors(intCounter).sngAngle & " degrees")
            Next

            ' The head is recentred only when the sweep was not stopped.
            If boolStop = False Then
                intHeadAngle = 0 + intScanOffsetDegrees
                Call ftnHero_Communicate("GMC3C861H", ">", 60000)
            End If

            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetHeroScanVectors - :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' "0000" is appended so that short input still has intDigits characters, and leading non-hex
    ''' characters are removed while the string is longer than intDigits. Because strHex is ByRef,
    ''' the caller's string changes too. Example: "xA3" with 2 digits becomes "A30000", which gives
    ''' 10 * 16 + 3 = 163.
    ''' </summary>
    Public Function ftnConvertHexStringToInteger(ByRef strHex As String, ByRef intDigits As Integer) As Integer
        ' Format:  3 bytes representing an integer from 0 to 32767; strHex is arranged with most significant byte first, least significant byte last
        Try
            ftnConvertHexStringToInteger = 0
            '  if the hex data has issues, pad with "0"
            strHex = strHex + "0000"
            '  This handles cases of "xxx" or "bad xxxLine ...."
            While ftnConvertHexCharToInteger(Left(strHex, 1)) < 0 And Len(strHex) > intDigits
                strHex = Replace(strHex, Left(strHex, 1), "", 1, 1)
            End While
            For intCounter = 1 To intDigits
                ftnConvertHexStringToInteger = ftnConvertHexStringToInteger * 16
                ftnConvertHexCharToInteger(Mid(strHex, intCounter, 1))
                ' A non-hex character inside the digit span adds -1 instead of a digit value.
                ftnConvertHexStringToInteger += ftnConvertHexCharToInteger(Mid(strHex, intCounter, 1))
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnConvertHexStringToInteger - :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' The ASCII code minus 48 maps '0'–'9' to 0–9 and 'A'–'F' to 17–22, which the next step lowers
    ''' by 7 to 10–15; 'C' is 67 - 48 = 19, then 12. Lowercase letters and every other character
    ''' give -1. An empty string throws in Asc, which is logged, and 0 is returned.
    ''' </summary>
    Public Function ftnConvertHexCharToInteger(ByRef strHex As String) As Integer
        '  OK to have it set to return -1 if an invalid character is sent here
        Try
            ftnConvertHexCharToInteger = Asc(Left(strHex, 1)) - 48
            If ftnConvertHexCharToInteger < 0 Or ftnConvertHexCharToInteger > 22 Or (ftnConvertHexCharToInteger > 9 And ftnConvertHexCharToInteger < 17) Then ftnConvertHexCharToInteger = -1
            If ftnConvertHexCharToInteger > 9 Then ftnConvertHexCharToInteger -= 7

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnConvertHexCharToInteger - :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Reads the range only when the Hero is selected, and returns 0 otherwise. The first two hex
    ''' digits of the "GS" reply are used, so the raw value is 0–255.
    ''' </summary>
    Private Function ftnGetHeroSonarRange() As Single
        Dim strResponse As String
        Dim sngReturn As Single = 0
        Try
            If boolHeroSelected = True Then
                strResponse = ftnHero_Communicate("GS", ">", 1000)
                sngReturn = ftnConvertHexStringToInteger(strResponse, 2)

                ' new KBeamer - different way:  take value returned and convert from 255 to zero
                '               note that this is sloppy.  255 SHOULD be returned as zero;  for now, convert this.
                If sngReturn = 255 Then sngReturn = 0

                ' convert the measured value (0 to 620 clicks) to sonar ranges (0 to 253 inches)
                '   the Kbeamer hero returns 0-620 as the range for the KBeamer plus distance to the obstacle (0-620 clicks)
                If sngReturn > 0 Then sngReturn = CSng(sngReturn * 0.408 + 3)

                If boolDebugHero = True Then Call frmDebug.subWriteLogs(" ftnGetHeroSonarRange:  Range = " & sngReturn & " inches")
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetHeroSonarRange :  " & ex.ToString)
        End Try
        Return sngReturn
    End Function
End Module
End Namespace
