' Turns a space-separated text command into one or more request/reply exchanges through
' ftnER1_SocketCommunicate and returns a reply string. ftnER1_SocketCommand is the only public
' entry point and picks a private handler by the first word. Each handler either rewrites and
' sends the command and then waits on "events", or parses the reply into map units, volts, bits or
' whole numbers. Module-level values such as boolBotIsMoving, boolStop, sngBotBatteryVoltage and
' strStatusBotVoltage carry state between calls, so a move sets the moving flag that the battery
' query checks later. Every handler catches its own exceptions, logs them and returns whatever
' reply it had built so far.
Option Strict Off
Option Explicit On

Namespace TorreRio
Module modIF_ER1_Socket_Top
    Function ftnER1_SocketCommand(ByRef strCommand As String) As String

        Dim strParsedText() As String
        Dim strResponse As String = ""

        Try
            ' Splits on single spaces, so repeated spaces produce empty fields; an empty command
            ' still gives one empty field, which falls through to Case Else.
            strParsedText = strCommand.Split(New Char() {CChar(" ")})

            ' In simulated mode only "play" commands go on to be handled; every other command
            ' returns an empty string without being sent.
            If (boolSimulatedMovement = False) Or (strParsedText(0) = "play") Then

                Select Case strParsedText(0)
                    Case "move"
                        ' While boolStop is set, move requests are dropped and an empty reply is
                        ' returned.
                        If boolStop = False Then
                            strResponse = ftnMoveCommand(strParsedText, strCommand)
                        End If

                    Case "battery"
                        strResponse = ftnGetBattery(strParsedText, strCommand)

                    Case "input"
                        ' A second word is required; a bare "input", or a second word other than
                        ' analog or digital, returns an empty reply.
                        If UBound(strParsedText) > 0 Then
                            If strParsedText(1) = "analog" Then
                                strResponse = ftnGetAnalog(strParsedText, strCommand)
                            ElseIf strParsedText(1) = "digital" Then
                                strResponse = ftnGetDigital()
                            End If
                        End If

                    Case "play"
                        strResponse = ftnSpeak(strCommand)

                    Case "position"
                        strResponse = ftnGetPosition(strParsedText)

                    Case "bumper"
                            strResponse = ftnGetBumper(strParsedText, strCommand)

                    Case "set"
                        strResponse = ftnSet(strParsedText, strCommand)

                    Case "stop"
                        strResponse = ftnStop(strParsedText, strCommand)

                    Case Else
                        ' Any other first word is sent unchanged, and its reply is returned as it
                        ' is.
                        strResponse = ftnER1_SocketCommunicate(strCommand, "OK", 1500)
                End Select
            End If

        Catch ex As Exception
            ' The reply then stays as it was before the failing call, normally empty.
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnER1_SocketCommand " & ex.ToString)
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' Sends a move whose size and wait time depend on strTypeOfMove, then waits for it to finish.
    ''' strCommand is ByVal, so the rewritten command never reaches the caller's string.
    ''' </summary>
    Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String

        Dim strResponse As String = "OK"
        Dim boolBotMovingWhenCalled As Boolean
        Dim sngTravel As Single
        Dim sngTimeout As Single

        Try
            ' Captured before the flag is set below, so a move issued while another is running
            ' only polls events instead of waiting for completion.
            boolBotMovingWhenCalled = boolBotIsMoving

            ' Fields 2 and 4 are taken as X and Y. For example, X=3 and Y=4 give 5.
            If strTypeOfMove = "XY" Then
                'Transform strParsedText for XY move
                ' Use sqrt(X^2 + Y^2) to replace the distance of the first parsedtext
                sngTravel = CSng(Math.Sqrt(Math.Pow(CSng(Val(strParsedText(2))), 2) + Math.Pow(CSng(Val(strParsedText(4))), 2)))
            Else
                ' For Turn and Fwd the second word is the amount; a missing field throws, nothing
                ' is sent, and the reply stays "OK".
                sngTravel = CSng(Val(strParsedText(1)))
            End If

            If strTypeOfMove = "Turn" Then
                ' Timeout in ms: with a travel of 90 and sngBotAngularVelocity of 45 this is 5000,
                ' plus sngStartOfMoveDelay, plus 4000.
                sngTimeout = Math.Abs((sngTravel / sngBotAngularVelocity) * 2500) + _
                                                  sngStartOfMoveDelay + 4000
                If sngTravel > 0 Then
                    ' Turns are padded away from zero by 4 plus one thirtieth of the angle. 90
                    ' becomes 97, and -90 becomes -97.
                    sngTravel = sngTravel + 4 + sngTravel / 30
                Else
                    sngTravel = sngTravel - 4 + sngTravel / 30
                End If
                ' The third word is carried over unchanged after the padded amount; the invariant
                ' culture keeps a dot as the decimal separator whatever the locale.
                strCommand = "move " & sngTravel.ToString(Globalization.CultureInfo.InvariantCulture) & " " & strParsedText(2)

            ElseIf strTypeOfMove = "Fwd" Then
                ' The travel is converted to inches and divided by the velocity times 2.54, then
                ' scaled by 2200, with the start delay and a 5000 ms margin added.
                sngTimeout = Math.Abs((ftnMapUnitsToInches(sngTravel) / (sngBotLinearVelocity * 2.54)) * _
                                                  2200) + sngStartOfMoveDelay + _
                                                  5000
                ' Forward moves are lengthened by one inch and backward moves by a third of an
                ' inch, each converted to map units first.
                If sngTravel > 0 Then
                    sngTravel = sngTravel + ftnInchesToMapUnits(1)
                Else
                    sngTravel = sngTravel - ftnInchesToMapUnits(0.33333F)
                End If
                strCommand = "move " & sngTravel.ToString(Globalization.CultureInfo.InvariantCulture) & " " & strParsedText(2)

            ElseIf strTypeOfMove = "XY" Then
                ' The velocity is capped at 30 in the estimate, and a larger 15000 ms margin is
                ' added. An XY command is sent as received; if strTypeOfMove matches none of the
                ' three, sngTimeout stays 0 and the command is also sent unchanged.
                sngTimeout = Math.Abs((ftnMapUnitsToInches(sngTravel) / (Math.Min(sngBotLinearVelocity, 30.0F) * 2.54)) * _
                                                  2200) + sngStartOfMoveDelay + _
                                                  15000
            End If

            ' The acknowledgement is discarded; only the events reply below becomes the result.
            ftnER1_SocketCommunicate(strCommand, "OK", 1000)
            boolBotIsMoving = True
            timeMoveCommandSent = Now
            If boolBotMovingWhenCalled Then
                ' Reads events with no expected text and a zero timeout instead of waiting for
                ' "move done".
                strResponse = ftnER1_SocketCommunicate("events", "", 0)
            Else
                If boolEnableLocalizationWhileMoving Or boolEnableMidCourseCorrection Then
                    ' Image recognition starts only for a move begun from rest, and only when
                    ' either option is enabled.
                    subStartImageRecognition()
                End If
                strResponse = ftnER1_SocketCommunicate("events", "move done", sngTimeout)
            End If

        Catch ex As Exception
            ' The reply stays "OK" if the failure came before the events reply was stored.
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnMoveCommand")
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' Turns a six-field "OK" reply into "OK x y", with the first two numbers converted from cm to
    ''' map units. For example, "OK 100 50 a b c" gives "OK", then ftnCmToMapUnits(100) and
    ''' ftnCmToMapUnits(50). Any other reply comes back as "ERROR :" directly followed by the raw
    ''' text.
    ''' </summary>
    Private Function ftnGetPosition(ByVal strParsedText() As String) As String

        Dim strResponse As String
        Dim strErrorString As String = "ERROR :"

        Try
            strResponse = ftnER1_SocketCommunicate("position", vbCr, 1000)

            strParsedText = strResponse.Split(New Char() {CChar(" ")})

            ' Exactly six fields are required, so a reply with more or fewer, including one with
            ' doubled spaces, is reported as an error.
            If UBound(strParsedText) = 5 Then

                If strParsedText(0) = "OK" Then
                    strErrorString = "OK "
                    strErrorString = strErrorString & ftnCmToMapUnits(Val(strParsedText(1))).ToString
                    strErrorString = strErrorString & " " & ftnCmToMapUnits(Val(strParsedText(2))).ToString
                Else : strErrorString = strErrorString & strResponse
                End If
            Else
                strErrorString = strErrorString & strResponse
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetPosition")
        End Try

        Return strErrorString
    End Function

    ''' <summary>
    ''' Returns the low three bits of the digital inputs as text: input 0x0D gives "5". "7" is
    ''' returned when the switches are disabled, when those bits are all clear, and when
    ''' ftnGetDigital falls back to 0xFF (0xFF And 7 = 7).
    ''' </summary>
    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String
        Dim strResponse As String = "7"
        Dim byteBumper As Byte

        Try
            If boolEnableBumperSwitches_ER1 = True Then
                byteBumper = ftnGetDigital() And 7
                If byteBumper = 0 Then
                    strResponse = "7"
                Else
                    strResponse = byteBumper.ToString
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetBumper")
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' Passes the stop command through unchanged; an exception gives an empty string.
    ''' </summary>
    Private Function ftnStop(ByVal strParsedText() As String, ByVal strCommand As String) As String
        Dim strResponse As String

        Try
             strResponse = ftnER1_SocketCommunicate(strCommand, "OK", 1000)

        Catch ex As Exception
            strResponse = ""
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnStop")
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' Passes the set command through unchanged; an exception gives an empty string.
    ''' </summary>
    Private Function ftnSet(ByRef strParsedText() As String, ByRef strCommand As String) As String

        Dim strResponse As String

        Try
            strResponse = ftnER1_SocketCommunicate(strCommand, "OK", 1000)

        Catch ex As Exception
            strResponse = ""
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnSet")
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' While boolBotIsMoving is set, no query is sent and the cached status text is returned.
    ''' </summary>
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        Dim strResponse As String
        Dim intVoltageReading As Integer = 0
        Dim strVoltageReading As String

        Try
            If boolBotIsMoving = False Then
                strVoltageReading = ftnER1_SocketCommunicate("input analog 15", "OK", 1100)
                strParsedText = strVoltageReading.Split(New Char() {CChar(" ")})
                If (UBound(strParsedText) >= 1) And (strParsedText(0) = "OK") Then
                    If Val(strParsedText(1)) > 0 Then
                        ' The raw reading is scaled from 16-bit full scale to 16.4 V, so 32768
                        ' gives 8.2 V. A zero or negative reading keeps the previous voltage.
                        sngBotBatteryVoltage = CSng(Val(strParsedText(1)) / 65536 * 16.4)
                    End If
                    strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                ElseIf (strParsedText(0) = "Error:") Or (sngBotBatteryVoltage = 0) Then
                    sngBotBatteryVoltage = 0
                    strStatusBotVoltage = "   ??   "
                End If
            End If
            strResponse = strStatusBotVoltage
            If strResponse = "   ??   " Then
                ' Re-enters the dispatcher with a play command, which gets past the simulated-mode
                ' check. This happens on every call while the status reads unknown, including
                ' calls made while the robot is moving.
                ftnER1_SocketCommand("play phrase 'No power'")
            End If

            'Update laptop battery status
            sngLaptopBatteryPercent = Int(SystemInformation.PowerStatus.BatteryLifePercent * 100)
            TorreRioClass.subUpdateAllText(tbpBotPose)

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetBattery")
            strResponse = ""
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' Returns the numbers after "OK" as whole numbers, each followed by a space. Empty fields
    ''' repeat the previous value, so "OK 12  34" gives "12 12 34 ". A reply that is not "OK" gives
    ''' an empty string. A value outside the Short range throws, and the values gathered so far are
    ''' returned.
    ''' </summary>
    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String

        Dim strResponse As String = ""
        Dim shortAnalogInput As Short = 0
        Dim strAnalogInput As String
        Dim intLoop As Integer

        Try
            strAnalogInput = ftnER1_SocketCommunicate(strCommand, "OK", 1500)
            strParsedText = strAnalogInput.Split(New Char() {CChar(" ")})
            If (strParsedText(0) = "OK") AndAlso (UBound(strParsedText) >= 1) Then
                shortAnalogInput = 0
                For intLoop = 1 To UBound(strParsedText)
                    If Not strParsedText(intLoop) Is Nothing And strParsedText(intLoop) <> "" Then
                        shortAnalogInput = CShort(Int(Val(strParsedText(intLoop))))
                    End If
                    strResponse = strResponse & shortAnalogInput.ToString & " "
                Next intLoop
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetAnalog")
        End Try

        Return strResponse

    End Function

    ''' <summary>
    ''' Falls back to 0xFF unless the reply has exactly four fields, "OK" first, and a hex second
    ''' field above zero; for example, "OK 0d x y" gives 13. A value above 255 makes CByte throw,
    ''' and the 0xFF fallback is returned.
    ''' </summary>
    Private Function ftnGetDigital() As Byte

        Dim strParsedText() As String
        Dim strDigitalInput As String
        Dim byteDigitalInput As Byte
        Dim strCommand As String

        Try
            byteDigitalInput = CByte("&Hff")
            strCommand = "input digital"
            strDigitalInput = ftnER1_SocketCommunicate(strCommand, "OK f", 1500)
            strGetDigital = strDigitalInput   ' For debug monitor
            strParsedText = strDigitalInput.Split(New Char() {CChar(" ")})
            If (UBound(strParsedText) = 3) AndAlso (strParsedText(0) = "OK") AndAlso (Val("&H" & strParsedText(1)) > 0) Then
                byteDigitalInput = CByte(Val("&H" & strParsedText(1)))
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetDigital")
        End Try

        Return byteDigitalInput

    End Function

    ''' <summary>
    ''' When muted, returns "OK" without doing anything. With boolPCVoice, the whole command,
    ''' including "play", is handed to subSpeak and "OK" is returned without contacting the robot.
    ''' </summary>
    Private Function ftnSpeak(ByVal strCommand As String) As String

        Dim strResponse As String
        Dim strParsedText() As String


        Try
            strResponse = "OK"
            strParsedText = strCommand.Split(New Char() {CChar(" ")})

            If boolMute = True Then
                strResponse = "OK"

            ElseIf (boolPCVoice = True) Then
                subSpeak(strCommand)
            Else
                ' The robot is sent "phrase" in place of "phraseA".
                If InStr(strCommand, "phraseA") Then
                    strCommand = strCommand.Replace("phraseA", "phrase")
                End If
                strResponse = ftnER1_SocketCommunicate(strCommand, "OK", 1000)
                ' The wait grows with word count: 1500 ms plus 650 for each field after the first,
                ' so "play phrase 'No power'" (four fields) waits 3450 ms. Both replies are
                ' joined.
                strResponse = strResponse & ftnER1_SocketCommunicate("events", "play done", _
                        1500 + UBound(strParsedText) * 650)
            End If

        Catch ex As Exception
            strResponse = ""
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnSpeak")
        End Try

        Return strResponse

    End Function


End Module
End Namespace
