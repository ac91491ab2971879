' Connects the program to a Hero robot over a serial port and exchanges text commands with it.
' ftnHeroComsConfig opens and sets up the port, wakes the robot and sends "GV". If the reply lacks
' "GotAHero", it walks the user through downloading and starting the interface program. Every
' exchange goes through ftnHero_Communicate, which uses boolHeroComInProgress to let only one
' exchange run at a time. It sends the command with subSendSerialData, then polls through
' ftnWaitForExpectedResponse and ftnReceiveSerialData until the expected text arrives or time runs
' out. subCloseComBot clears boolBotConnected, so the next configuration call sets the port up
' again.
Namespace TorreRio
Module modIF_Hero

    'Robot Serial Ports
    Private comBot As Ports.SerialPort = New Ports.SerialPort
    Private boolMoveInProgress As Boolean = False
    ''' <summary>
    ''' Busy flag shared by every ftnHero_Communicate call; while it is True, other callers wait up
    ''' to 7 seconds before giving up.
    ''' </summary>
    Private boolHeroComInProgress As Boolean = False

    ''' <summary>
    ''' Returns True once the robot answers "GotAHero", and stores the outcome in boolBotConnected;
    ''' when already connected it returns True without touching the port.
    ''' </summary>
    Public Function ftnHeroComsConfig() As Boolean

        'This initializes the bot com port

        Dim boolComBotConfig As Boolean = boolBotConnected
        Dim strStatus As String

        Try

            If boolBotConnected = False Then

                'close the com port
                subCloseComBot()

                ' Only ports the operating system reports right now are accepted, so an unplugged
                ' adapter goes to the invalid-port message rather than throwing on Open.
                Dim my_ports As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.Ports.SerialPortNames
                If boolShutDown = False And comBot.PortName <> "None" And my_ports.Contains(strBotComName) = True Then

                    With comBot
                        .PortName = strBotComName
                        .BaudRate = 9600        'Bits per second
                        .DataBits = 7           'Number of bits in a character
                        .Parity = Ports.Parity.None  'No parity bit
                        .StopBits = Ports.StopBits.One '1 stop bit
                        .Handshake = Ports.Handshake.None 'no hand shaking

                    End With

                    ' Open throws if the port is busy or missing, and the Catch below then reports
                    ' the robot as not detected.
                    comBot.Open()       'open the com port
                    If comBot.IsOpen = False Then

                        subSpeak("play phrase Beep")
                        Dim strMessage As String = " ERROR:  Hero Robot not detected."
                        MsgBox(strMessage)

                    Else

                        Dim strCom As String
                        Dim strResp As String
                        Dim intWait As Integer

                        'Check whether the Hero is running its interface program

                        strCom = " "
                        strResp = ">"
                        intWait = 1000
                        ' Both wake-up calls send a single space and wait up to 1000 ms for the
                        ' ">" prompt; their replies are discarded.
                        ftnHero_Communicate(strCom, strResp, intWait)      'wake up the Hero
                        strResp = " "
                        strCom = ">"
                        intWait = 1000
                        ftnHero_Communicate(strResp, strCom, intWait)

                        ' After cleanup the reply to "GV" is just the robot's text, for example
                        ' "GotAHero" when the interface program is running.
                        strCom = "GV"
                        strResp = ">"
                        intWait = 1000
                        strStatus = ftnHero_Communicate(strCom, strResp, intWait)
                        If InStr(strStatus, "GotAHero") = 0 Then

                            subSpeak("play phrase Beep")
                            Dim strMessage As String = " Download Hero's interface program by" & vbCrLf _
                                                    & "   1. Press 'Reset' then Enter '3A' on Hero" & vbCrLf _
                                                    & "   2. Press 'OK' below" & vbCrLf _
                                                    & "   3. Wait for download to complete" & vbCrLf & vbCrLf _
                                                    & " (Hero will say 'Ready' if download is sucessful)"
                            MsgBox(strMessage)
                            ' Returns only after the download finishes; the next message box then
                            ' asks the user to start the program by hand before it is probed
                            ' again.
                            subHeroS19Download()

                            subSpeak("play phrase Beep")
                            strMessage = " Start Hero's interface program by" & vbCrLf _
                                            & "   1. Enter 'AD0200' on Hero" & vbCrLf _
                                            & " (Hero will display 'GH-100.' if sucessful)" & vbCrLf _
                                            & "   2. Press 'OK' below" & vbCrLf _
                                            & " (Hero will display '-HEro-.' if sucessful)"
                            MsgBox(strMessage)

                            strResp = " "
                            strCom = ">"
                            intWait = 1000
                            ftnHero_Communicate(strResp, strCom, intWait)

                            strCom = "GV"
                            strResp = ">"
                            intWait = 1000
                            strStatus = ftnHero_Communicate(strCom, strResp, intWait)
                            If InStr(strStatus, "GotAHero") = 0 Then

                                subSpeak("play phrase Beep")
                                strMessage = " Download Failed"
                                MsgBox(strMessage)

                            Else

                                boolComBotConfig = True
                                boolBotConnected = True

                                'set the gyro to bot tilt mode
                                strCom = "GD08374F051D88"
                                strResp = ">"
                                intWait = 1000
                                ftnHero_Communicate(strCom, strResp, intWait)

                            End If

                        Else

                            ' The interface program already answered, so no download is needed.
                            boolComBotConfig = True

                        End If

                    End If

                Else

                    'invalid comport selected
                    If boolShutDown = False Then

                        Dim strMessage As String = " ERROR:  Invalid Bot Com Port selected."
                        MsgBox(strMessage)

                    End If

                End If

                If boolDebugHero = True Then frmDebug.subWriteLogs(" ftnHeroComsConfig   " & boolComBotConfig & "  " & comBot.PortName.ToString)

                ' Runs on every path inside the If, so a failed probe or an invalid port leaves
                ' the robot marked disconnected.
                boolBotConnected = boolComBotConfig

            End If

        Catch ex As Exception

            ' Any exception from opening or talking to the port is treated as a missing robot.
            strStatusDriving = "ERROR: Hero Robot not detected."

            subSpeak("play phrase Beep")
            Dim strMessage As String = " ERROR:  Hero Robot not detected."
            MsgBox(strMessage)

            boolComBotConfig = False
            boolBotConnected = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnHeroComsConfig :  " & ex.ToString)

        End Try

        Return boolComBotConfig

    End Function

    ''' <summary>
    ''' Sends one command and returns the cleaned reply, or "" when the port is busy for 7 seconds,
    ''' when shutdown is set, or when no response is expected.
    ''' </summary>
    Public Function ftnHero_Communicate(ByRef strCommand As String, ByRef strResponse As String, ByRef intTimeOut As Integer) As String

        Dim strReceivedData As String = ""
        Dim datExpireTime As Date

        Try

            'check if com is free to use
            datExpireTime = Now.AddMilliseconds(7000)
            While boolHeroComInProgress = True And Now < datExpireTime And Not boolShutDown
                Threading.Thread.Sleep(50)
                If boolDebugHero = True Then frmDebug.subWriteLogs(" ftnHero_Communicate:  Com In Progress")
            End While

            'Com is free, start comunication routine
            If boolShutDown = False And boolHeroComInProgress = False Then

                ' Reopens a closed port first; ftnHeroComsConfig calls back into this function,
                ' which works because the busy flag is not yet set.
                If comBot Is Nothing Or comBot.IsOpen = False Then
                    ftnHeroComsConfig()
                End If

                ' Set only after the reconnect attempt, so the nested calls from ftnHeroComsConfig
                ' are not blocked by this exchange.
                boolHeroComInProgress = True

                If comBot IsNot Nothing AndAlso comBot.IsOpen = True Then
                    'Send the command
                    subSendSerialData(strCommand)

                    'Now wait for the bot to respond

                    If strResponse <> "" And intTimeOut <> 0 Then
                        ' An empty expected response or a zero timeout makes the command
                        ' fire-and-forget, and "" is returned.
                        strReceivedData = ftnWaitForExpectedResponse(strResponse, intTimeOut, strCommand)
                    End If

                End If

                ' Released on every normal path, and also in the Catch, so a failed exchange
                ' cannot lock out later callers.
                boolHeroComInProgress = False

            End If

        Catch ex As Exception
            boolHeroComInProgress = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnHero_Communicate :  " & ex.ToString)
        End Try

        Return strReceivedData

    End Function

    ''' <summary>
    ''' Collects serial input until strTextToWaitFor appears, the timeout passes or shutdown is set,
    ''' then strips the echo and formatting.
    ''' </summary>
    Public Function ftnWaitForExpectedResponse(ByRef strTextToWaitFor As String, ByRef intTimeOut As Integer, ByRef strCommand As String) As String

        Dim statusReply As String = ""
        Dim datExpireTime As Date

        Try

            ' Clears whatever is already buffered; its return value is dropped.
            ftnReceiveSerialData()

            ' Set to the greater of 1000 ms or intTimeOut
            comBot.ReadTimeout = Math.Max(1000, intTimeOut)

            ' The loop deadline uses intTimeOut as given, while the read timeout above never goes
            ' below 1000 ms.
            datExpireTime = Now.AddMilliseconds(intTimeOut)
            Dim oneSerialReply As String
            ' Polls every 25 ms and appends each chunk, so a reply split across several reads is
            ' still matched.
            Do

                oneSerialReply = ftnReceiveSerialData()
                statusReply = statusReply & oneSerialReply

                Threading.Thread.Sleep(25)

            Loop Until Now > datExpireTime Or (InStr(statusReply, strTextToWaitFor) <> 0) Or boolShutDown = True

            If Now > datExpireTime Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  WARNING: Bot Communication Timeout while waiting for response: " & strTextToWaitFor & " /// Actual Response = " & statusReply)
                statusReply = statusReply & " com timeout ERROR"
            End If

            If boolDebugHero = True Then
                frmDebug.subWriteLogs(Now & " }}}}}}}}}}====     Received From Bot:    " & statusReply)
                frmDebug.subWriteLogs(Now & " }}}}}}}}}}====     Expected From Bot:    " & strTextToWaitFor)
                frmDebug.subWriteLogs(Now & " }}}}}}}}}}==== ")
            End If

            ' Example: sending "GV" and waiting for ">" with a buffer of "GV" CR LF "GotAHero" CR
            ' LF ">" leaves "GotAHero". Because spaces are stripped afterwards, a timeout marker
            ' comes back as "comtimeoutERROR".
            statusReply = Replace(statusReply, strCommand, "")
            statusReply = Replace(statusReply, vbCr, "")
            statusReply = Replace(statusReply, vbLf, "")
            statusReply = Replace(statusReply, " ", "")
            statusReply = Replace(statusReply, strTextToWaitFor, "")

        Catch ex As Exception
            ' Added after the cleanup, so this marker keeps its spaces.
            statusReply = statusReply & " COM ERROR"
            frmDebug.subWriteLogs(" EXCEPTION in ftnWaitForExpectedResponse :  " & ex.ToString)
        End Try

        Return statusReply

    End Function

    ''' <summary>
    ''' Returns all characters received so far and empties the input buffer.
    ''' </summary>
    Public Function ftnReceiveSerialData() As String

        Dim strReadIn As String

        Try
            ' ReadExisting returns immediately with whatever is buffered, possibly "", so the
            ' caller's loop does the waiting.
            strReadIn = comBot.ReadExisting
            comBot.DiscardInBuffer()
        Catch ex As TimeoutException
            ' Only a timeout is handled here; other exceptions reach the caller's Catch.
            strReadIn = ""
            frmDebug.subWriteLogs(" EXCEPTION in ftnReceiveSerialData = :  " & ex.ToString)
        End Try

        Return strReadIn

    End Function

    ''' <summary>
    ''' Writes the text one character at a time, then CR LF. For example, "GV" takes about 10 ms of
    ''' pauses before the line ending.
    ''' </summary>
    Public Sub subSendSerialData(ByVal strData As String)

        Dim strEachChar As String

        Try

            If boolDebugHero = True Then frmDebug.subWriteLogs(Now & " }}}}}}}}}}====     Sent to Bot:    " & strData)

            'send the data via serial port.
            strEachChar = ""
            For intCounter As Integer = 1 To Len(strData)
                strEachChar = Mid(strData, intCounter, 1)
                comBot.Write(strEachChar)
                Threading.Thread.Sleep(5)       'this is needed to slow down the serial output. Otherwise the Hero does not hear everything sent
            Next intCounter

            comBot.Write(vbCrLf)        'send a carriage feed at the end of the data

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subSendSerialData :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Closes the port if it is open and marks the robot disconnected, so the next
    ''' ftnHeroComsConfig call goes through the full setup again.
    ''' </summary>
    Public Sub subCloseComBot()

        Try

            If boolDebugHero = True Then frmDebug.subWriteLogs(Now & " subCloseComBot:  START")

            If comBot IsNot Nothing AndAlso comBot.IsOpen = True Then
                comBot.Close()
            End If

            ' Skipped if Close throws, in which case the connected flag keeps its old value.
            boolBotConnected = False

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subCloseComBot :  " & ex.ToString)
        End Try

    End Sub

End Module
End Namespace
