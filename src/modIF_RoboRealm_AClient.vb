' Bridges the program and a RoboRealm server on the local machine over TCP port 6060, exchanging
' XML request strings that read and write RoboRealm variables. Callers on any thread go through
' ftnSendCommandRR, which leaves the request in shared module fields and signals an event. The
' MainRoboRealm loop in classRoboRealmClient picks the request up and sends it. An asynchronous
' receive chain collects the replies and hands them back through a second pair of events.
' ControlRRBot and AllowRRToControlBot use the variable calls to drive a robot, either from this
' program or from RoboRealm's own "move" variable.
Option Explicit On

Namespace TorreRio
Module modIF_RoboRealm_AClient
    ''' <summary>
    ''' Request text handed from ftnSendCommandRR to the sending loop; it holds one request only, so
    ''' a second call made before the loop sends overwrites the first.
    ''' </summary>
    Public strRoboRealmSendMessage As String = ""
    ''' <summary>
    ''' Latest text from the receive callback; it is rewritten with the partial reply after every
    ''' chunk, not only when a reply is complete.
    ''' </summary>
    Public strRoboRealmReceiveMessage As String = ""
    ''' <summary>
    ''' Wakes the sending loop, but the flag on the next line is what decides whether to send, so a
    ''' request is still sent within the loop's 2000 ms wait even if this event was reset before the
    ''' loop saw it.
    ''' </summary>
    Public evntRoboRealmDataWaitingToSend As New Threading.ManualResetEvent(False)
    Public boolRoboRealmDataWaitingToSend As Boolean = False
    ''' <summary>
    ''' Set by subSendCallback, on success or failure, to release subSend.
    ''' </summary>
    Public evntRoboRealmDataSent As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Handshake with the reader: the receive callback sets this once a full reply is in, then
    ''' waits up to 1500 ms for ftnGetTextRR to set ClientDataPassed before it clears both.
    ''' </summary>
    Public evntRoboRealmDataReceived As New Threading.ManualResetEvent(False)
    Public evntRoboRealmClientDataPassed As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' Set by any socket failure or a closed connection; it ends the sending loop, so MainRoboRealm
    ''' disconnects and builds a fresh connection.
    ''' </summary>
    Private boolErrorDetected As Boolean = False

    '=========================================================
    '=========      Control RoboRealm Bot       ==============
    '=========================================================

    Public Sub ControlRRBot(ByVal sngDistance As Single, ByVal strTypeOfMove As String)
        On Error Resume Next

        ' Estimated move time in milliseconds. A short move that never reaches cruise speed takes
        ' sqrt(distance / acceleration), scaled by 1100. A longer one takes the cruise stretch
        ' (distance less 1.4 times the acceleration distance) at cruise speed plus the
        ' acceleration time, scaled by 1000. For any other move type the estimate stays 0.
        Dim sngTimeToComplete As Single
        If strTypeOfMove = "Fwd" Then
            If Math.Abs(sngDistance) < sngBotLinearAccelerationDistance Then
                sngTimeToComplete = CSng(Math.Sqrt(Math.Abs(sngDistance) / ftnCmToMapUnits(sngBotLinearAcceleration)) * 1100)
            Else
                sngTimeToComplete = CSng((((Math.Abs(sngDistance) - 1.4 * sngBotLinearAccelerationDistance) / ftnCmToMapUnits(sngBotLinearVelocity)) + sngBotLinearAccelerationTime) * 1000)
            End If
        ElseIf strTypeOfMove = "Turn" Then
            If Math.Abs(sngDistance) < sngBotAngularAccelerationDistance Then
                ' For example, a turn of 4 with an angular acceleration of 1, when 4 is below the
                ' angular acceleration distance, gives sqrt(4) * 1100 = 2200 ms.
                sngTimeToComplete = CSng(Math.Sqrt(Math.Abs(sngDistance) / sngBotAngularAcceleration) * 1100)
            Else
                sngTimeToComplete = CSng((((Math.Abs(sngDistance) - 1.4 * sngBotAngularAccelerationDistance) / sngBotAngularVelocity) + sngBotAngularAccelerationTime) * 1000)
            End If
        End If

        ' The distance is sent in whole inches as a 16-bit integer, before the command variable is
        ' set. A value outside the 16-bit range raises an error that On Error Resume Next skips,
        ' so intDistance is not sent.
        ftnSetVariableRR("intDistance", CStr(CShort(ftnMapUnitsToInches(sngDistance))))
        If strTypeOfMove = "Turn" Then
            ftnSetVariableRR("command", "turn")
        ElseIf strTypeOfMove = "Fwd" Then
            ftnSetVariableRR("command", "move")
        End If

        Dim strTextReceived As String = " "
        subDoEventsIfMainThread()
        ' The deadline allows eight times the estimate plus 4 seconds; an estimate of 500 ms gives
        ' a deadline 8000 ms from now.
        Dim timStartTime As Date = Now, timTimeForMove As Date = timStartTime.AddMilliseconds(sngTimeToComplete * 8 + 4000)
        ' The wait ends at the deadline, when RoboRealm's command variable reads "0", or when the
        ' stop or collision flag is raised; each pass is a full request and reply round trip.
        Do
            subDoEventsIfMainThread()
            timStartTime = Now
        Loop Until timStartTime > timTimeForMove Or ftnGetVariableFromRR("command") = "0" Or boolStop Or boolCollisionDetected

        ' Whatever ended the wait, RoboRealm is told to stop and its move variable is zeroed.
        ftnSetVariableRR("command", "stop")
        ftnSetVariableRR("move", 0)
    End Sub

    Public Sub AllowRRToControlBot()
        ' Tracks whether a stop has been acted on; because it starts False, the first stop reading
        ' always calls ftnBotStop.
        Dim boolBotStopped As Boolean = False
        On Error Resume Next

        ' Raised for the whole loop and lowered only when the loop ends.
        boolAllowRRToControlBotIsActive = True

        ' Runs until control is withdrawn, the RoboRealm link drops or shutdown begins; with
        ' boolER1Selected off, each pass only pumps events and reads "move".
        Do While boolAllowRoboRealmToControlBot And classRoboRealmClient.Connected And Not boolShutDown
            subDoEventsIfMainThread()
            ' Val turns non-numeric or empty replies into 0, which is EnuCommand.stop.
            Dim intBotMove As Integer = CInt(Val(ftnGetVariableFromRR("move")))
            If boolER1Selected Then
                Select Case intBotMove
                    Case EnuCommand.stop
                        If Not boolBotStopped Then
                            tbpBotPose = ftnBotStop(tbpBotPose)
                        End If
                        boolBotStopped = True
                    ' A motion command is sent only when the bot was stopped, as a long open-ended
                    ' move (330 inches or 720 degrees) that runs until the next stop; switching
                    ' straight from one motion value to another sends nothing new.
                    Case EnuCommand.forward
                        If boolBotStopped Then
                            boolBotStopped = False
                            ftnER1_Communicate("move 330 inches", "", 0)
                        End If
                    Case EnuCommand.reverse
                        If boolBotStopped Then
                            boolBotStopped = False
                            ftnER1_Communicate("move -330 inches", "", 0)
                        End If
                    Case EnuCommand.turnright
                        If boolBotStopped Then
                            boolBotStopped = False
                            ftnER1_Communicate("move 720 degrees", "", 0)
                        End If
                    Case EnuCommand.turnleft
                        If boolBotStopped Then
                            boolBotStopped = False
                            ftnER1_Communicate("move -720 degrees", "", 0)
                        End If
                End Select
                ' Position and battery readings are copied back into RoboRealm variables on every
                ' pass, with any "OK" removed from the position text.
                Dim strTextReceived As String = ftnSendCommand("position")
                If InStr(strTextReceived, "OK") Then
                    strTextReceived = strTextReceived.Replace("OK", "")
                End If
                ftnSetVariableRR("position", strTextReceived)
                ' The battery reply itself is discarded; strStatusBotVoltage is what gets
                ' forwarded.
                ftnSendCommand("battery")
                ftnSetVariableRR("battery", strStatusBotVoltage)
            End If
        Loop

        boolAllowRRToControlBotIsActive = False
    End Sub

    '=========================================================
    '      Get & Set RoboRealm Variable & Send Command
    '=========================================================

    Public Function ftnGetVariableFromRR(ByVal strVariable As String) As String
        On Error Resume Next

        ' Wraps the name in a get_variable request and strips the response wrapper: for command, a
        ' reply of <response><command>0</command></response> yields "0". If a wrapper tag is
        ' missing, that part of the raw reply is left in place.
        Dim strSend As String = "", strResponse As String = ""
        strSend = "<request><get_variable>XXXX</get_variable></request>"
        strSend = strSend.Replace("XXXX", strVariable)

        strResponse = ftnSendCommandRR(strSend)

        If InStr(strResponse, "<response><" & strVariable & ">") Then
            strResponse = strResponse.Replace("<response><" & strVariable & ">", "")
        End If
        If InStr(strResponse, "</" & strVariable & "></response>") Then
            ftnGetVariableFromRR = strResponse.Replace("</" & strVariable & "></response>", "")
        Else
            ftnGetVariableFromRR = strResponse
        End If
    End Function

    Public Function ftnSetVariableRR(ByVal strVariable As String, ByVal strValue As String) As String
        On Error Resume Next

        ' Name and value are substituted as raw text into the XML, and the raw reply is returned
        ' unparsed.
        Dim strResponse As String = "", strSend As String = ""
        strSend = "<request><set_variable><name>XXXX</name><value>YYYY</value></set_variable></request>"
        strSend = strSend.Replace("XXXX", strVariable)
        strSend = strSend.Replace("YYYY", strValue)
        strResponse = ftnSendCommandRR(strSend)
        ftnSetVariableRR = strResponse
    End Function

    Public Function ftnSendCommandRR(ByVal strCommand As String) As String
        Try
            ' ClientDataPassed is reset before the request is published. The message is stored
            ' before the flag and event are raised, so the sending loop never sees the flag paired
            ' with an old message.
            evntRoboRealmClientDataPassed.Reset()
            strRoboRealmSendMessage = strCommand
            boolRoboRealmDataWaitingToSend = True
            evntRoboRealmDataWaitingToSend.Set()
            ' Waits up to 1500 ms for a complete reply; if none comes, the text returned is
            ' whatever the receive callback last stored.
            Return ftnGetTextRR(True)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function ftnTransmitRR(ByVal strCommand As String, ByVal strResponse As String, ByVal inttimeOut As Integer) As String
        On Error Resume Next

        ' Returns "" when no expected text is given. Otherwise it keeps reading after the send
        ' until that text appears or the timeout passes. The reply consumed inside
        ' ftnSendCommandRR is not part of the result.
        ftnTransmitRR = ""
        ftnSendCommandRR(strCommand)
        If strResponse <> "" Then
            ftnTransmitRR = ftnWaitForExpectedResponseRR(strResponse, inttimeOut)
        End If
    End Function

    Public Function ftnWaitForExpectedResponseRR(ByVal strTextToWaitFor As String, ByVal inttimeOut As Integer) As String
        On Error Resume Next

        ' Reads without waiting, so this spins for up to inttimeOut milliseconds and appends each
        ' read to the result; boolStop also ends it.
        Dim timStartTime As Date = Now, timTimeOut As Date = timStartTime.AddMilliseconds(inttimeOut)
        ftnWaitForExpectedResponseRR = ""
        Do
            ftnWaitForExpectedResponseRR &= ftnGetTextRR(False)
        Loop Until Now > timTimeOut Or InStr(ftnWaitForExpectedResponseRR, strTextToWaitFor) > 0 Or boolStop
    End Function

    '=========================================================
    '========= RoboRealm Send, Receive, & Open Port =========
    '=========================================================
    Public Function ftnGetTextRR(ByVal boolWait As Boolean) As String
        On Error Resume Next

        ftnGetTextRR = ""

        ' Returns "" when the link is down. With boolWait set, it first blocks up to 1500 ms for a
        ' finished reply. In either case it then resets the reply event and sets ClientDataPassed,
        ' which frees the receive callback waiting on the reader.
        If classRoboRealmClient.Connected Then
            If boolWait Then evntRoboRealmDataReceived.WaitOne(1500, True)
            evntRoboRealmDataReceived.Reset()
            ftnGetTextRR = strRoboRealmReceiveMessage
            evntRoboRealmClientDataPassed.Set()
        End If
    End Function

    ''' <summary>
    ''' Values of RoboRealm's "move" variable.
    ''' </summary>
    Public Enum EnuCommand
        ''' <summary>
        ''' Default numbering applies: stop 0, forward 1, reverse 2, turnright 3, turnleft 4,
        ''' compared against the number read from "move".
        ''' </summary>
        [stop]
        forward
        reverse
        turnright
        turnleft
    End Enum

    Public Class classRoboRealmClient
        ''' <summary>
        ''' Set on a successful connect, though MainRoboRealm relies on a fixed sleep and Connected
        ''' rather than waiting on it.
        ''' </summary>
        Public Shared evntConnectDone As New Threading.ManualResetEvent(False)
        Public Shared Connected As Boolean = False

        Public Sub MainRoboRealm()
            Dim byteServerBytesReceived(1023) As Byte
            Dim ipAddr As System.Net.IPAddress = System.Net.IPAddress.Parse("127.0.0.1")

            Do Until boolShutDown

                Dim RoboRealmServerEndPoint As New System.Net.IPEndPoint(ipAddr, 6060)
                Dim RoboRealmClientSocket As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                If (boolRoboRealmBotSelected Or boolAllowRoboRealmToControlBot Or boolEnableLocalRR Or boolEnableAVM) And Not boolShutDown Then
                    boolErrorDetected = False
                    RoboRealmClientSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, 1)
                    Try
                        If boolEnableLocalRR And Not Connected And Not boolShutDown Then
                            Threading.Thread.Sleep(100)
                            ' Connecting is asynchronous; the 2300 ms sleep leaves
                            ' subConnectCallback time to set Connected before receiving starts.
                            RoboRealmClientSocket.BeginConnect(RoboRealmServerEndPoint, AddressOf subConnectCallback, RoboRealmClientSocket)
                            Threading.Thread.Sleep(2300)
                            If Connected Then subReceive(RoboRealmClientSocket)
                        End If
                        Do While Connected And (boolRoboRealmBotSelected Or boolAllowRoboRealmToControlBot Or boolEnableLocalRR Or boolEnableAVM) And Not boolErrorDetected And Not boolShutDown
                            ' Wakes on a request or after 2000 ms, so the connection and shutdown
                            ' flags are rechecked on every pass.
                            evntRoboRealmDataWaitingToSend.WaitOne(2000)
                            If boolRoboRealmDataWaitingToSend And Not boolErrorDetected And Not boolShutDown Then
                                ' The flag is cleared before sending, but the event is reset only
                                ' after subSend returns. A request arriving during a send keeps
                                ' its flag and goes out on a later pass.
                                boolRoboRealmDataWaitingToSend = False
                                subSend(RoboRealmClientSocket, strRoboRealmSendMessage)
                                evntRoboRealmDataWaitingToSend.Reset()
                            End If
                        Loop
                        ' Any exit from the serving loop, or an exception, tears down this socket;
                        ' the next pass makes a new one.
                        subDisconnect(RoboRealmClientSocket)
                        Connected = False
                    Catch ex As Exception
                        subDisconnect(RoboRealmClientSocket)
                        Connected = False
                    End Try
                Else
                    subDisconnect(RoboRealmClientSocket)
                    Connected = False
                End If
                If Not (boolEnableLocalRR Or boolEnableAVM) Then Threading.Thread.Sleep(500)
                Threading.Thread.Sleep(500)
            Loop
        End Sub

        Private Sub subDisconnect(ByRef client As Net.Sockets.Socket)
            ' Shuts down both directions, then disconnects and disposes, with 500 ms pauses
            ' between steps. The socket is kept for reuse only when not shutting down. A failure
            ' here marks the link in error.
            Try
                If Not client Is Nothing Then
                    If client.Connected Then
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        Threading.Thread.Sleep(500)
                        client.Disconnect(Not boolShutDown)
                        Threading.Thread.Sleep(500)
                    End If
                    client.Dispose()
                End If
                Threading.Thread.Sleep(500)
            Catch ex As Exception
                Connected = False
                boolErrorDetected = True
                If Not client Is Nothing Then client.Dispose()
                Threading.Thread.Sleep(500)
            End Try
        End Sub

        '##################################################
        '######### RoboRealm Receive and Connect ##########
        '##################################################

        Private Shared Sub subConnectCallback(ByVal ar As IAsyncResult)
            Try
                Dim client As Net.Sockets.Socket = CType(ar.AsyncState, Net.Sockets.Socket)
                ' EndConnect is called only when the socket reports connected; otherwise Connected
                ' ends up False and a later pass retries.
                If client.Connected And Not boolShutDown Then
                    client.EndConnect(ar)
                    evntConnectDone.Set()
                End If
                Connected = client.Connected
            Catch ex As Exception
                boolErrorDetected = True
            End Try
        End Sub

        Private Shared Sub subReceive(ByVal client As Net.Sockets.Socket)
            If Connected And Not boolShutDown Then
                Try
                    ' Starts the receive chain with a fresh state holding the socket, a buffer and
                    ' a text builder, reading up to 4096 bytes at a time.
                    Dim state As New typeSocketClass
                    state.workSocket = client
                    client.BeginReceive(state.byteReceiveBuffer, 0, 4096, Net.Sockets.SocketFlags.None, AddressOf subReceiveCallback, state)
                Catch ex As Exception
                    boolErrorDetected = True
                End Try
            End If
        End Sub

        Private Shared Sub subReceiveCallback(ByVal ar As IAsyncResult)
            Try
                If Connected And Not boolShutDown Then
                    Dim state As typeSocketClass = CType(ar.AsyncState, typeSocketClass)
                    Dim client As Net.Sockets.Socket = state.workSocket
                    ' These timeouts apply only to synchronous socket calls.
                    client.ReceiveTimeout = 5000
                    client.SendTimeout = 5000
                    Dim bytesRead As Integer = client.EndReceive(ar)
                    If Not boolErrorDetected And bytesRead > 0 And Not boolShutDown Then
                        ' Chunks accumulate as ASCII and the shared message is updated after each
                        ' one. For example, chunks "<response><command>" and
                        ' "0</command></response>" publish the partial text first and signal only
                        ' after the second, when "/response>" appears.
                        state.sbReceivedData.Append(System.Text.Encoding.ASCII.GetString(state.byteReceiveBuffer, 0, bytesRead))
                        strRoboRealmReceiveMessage = state.sbReceivedData.ToString
                        If strRoboRealmReceiveMessage.IndexOf("/response>") > -1 Then
                            ' On a complete reply the builder is emptied and the reader is
                            ' signalled. This callback then holds up to 1500 ms for ftnGetTextRR
                            ' before resetting both events and receiving again.
                            state.sbReceivedData = New System.Text.StringBuilder("")
                            evntRoboRealmDataReceived.Set()
                            evntRoboRealmClientDataPassed.WaitOne(1500)
                            evntRoboRealmDataReceived.Reset()
                            evntRoboRealmClientDataPassed.Reset()
                        End If
                    End If
                    ' Zero bytes means the server closed the connection: the link is marked down
                    ' and the chain is not re-armed.
                    If bytesRead = 0 Then
                        Connected = False
                        boolErrorDetected = True
                    End If
                    ' Re-arms the next read with the same state, so partial text carries over.
                    If Not boolErrorDetected Then client.BeginReceive(state.byteReceiveBuffer, 0, 4096, Net.Sockets.SocketFlags.None, AddressOf subReceiveCallback, state)
                End If
            Catch ex As Exception
                boolErrorDetected = True
            End Try
        End Sub

        '==========================================
        '======== RoboRealm Send Commands =========
        '==========================================

        Private Sub subSend(ByVal RoboRealmClientSocket As Net.Sockets.Socket, ByVal strMessage As String)
            Try
                Dim byteSendBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(strMessage)
                RoboRealmClientSocket.BeginSend(byteSendBuffer, 0, byteSendBuffer.Length, Net.Sockets.SocketFlags.None, AddressOf subSendCallback, RoboRealmClientSocket)
            Catch ex As Exception
                boolErrorDetected = True
            End Try
            ' Blocks the sending loop up to 10 seconds, until subSendCallback signals completion.
            evntRoboRealmDataSent.WaitOne(10000)
            evntRoboRealmDataSent.Reset()
        End Sub

        Private Sub subSendCallback(ByVal ar As IAsyncResult)
            Try
                Dim client As Net.Sockets.Socket = CType(ar.AsyncState, Net.Sockets.Socket)
                client.EndSend(ar)
                evntRoboRealmDataSent.Set()
            Catch ex As Exception
                ' The event is set on failure too, so subSend is not left waiting the full 10
                ' seconds.
                evntRoboRealmDataSent.Set()
                boolErrorDetected = True
            End Try
        End Sub


    End Class                                                 '###### End of RoboRealm Class

End Module
End Namespace
