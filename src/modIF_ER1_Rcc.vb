' Exchanges text commands and replies with the ER1 robot over one TCP socket, splitting the work
' between calling code and the client loop in classER1Client. A caller goes through
' ftnER1_SocketCommunicate. It logs in when needed, hands the command to the client loop through
' strER1SendMessage and evntER1DataWaitingToSend, then polls ftnWaitForExpectedResponse until the
' expected text appears or the timeout passes. Receive callbacks append to strER1ReceiveMessage
' and signal evntER1DataReceived. ftnGetER1Response takes and clears that text, then signals
' evntER1ClientDataPassed so the receiver can go on. Disconnects and socket failures set
' boolErrorDetected, which makes subMain drop the socket and connect again.
Imports System.Threading
Namespace TorreRio
Module modIF_ER1_Rcc
    ''' <summary>
    ''' Single outgoing slot holding one command plus CRLF, filled by ftnSendCommandER1 and read by
    ''' the send loop in subMain; a second command queued before the loop picks up the first
    ''' replaces it.
    ''' </summary>
    Public strER1SendMessage As String = ""
    ''' <summary>
    ''' Receive buffer shared between the socket callbacks, which append to it, and
    ''' ftnGetER1Response, which takes the whole text and empties it.
    ''' </summary>
    Public strER1ReceiveMessage As String = ""
    Public evntER1DataWaitingToSend As New ManualResetEvent(False)
    ''' <summary>
    ''' The send loop acts only when this flag is set, because the event wait also returns every
    ''' second on timeout.
    ''' </summary>
    Public boolER1DataWaitingToSend As Boolean = False
    Public evntER1DataSent As New ManualResetEvent(False)
    Public evntER1DataReceived As New ManualResetEvent(False)
    ''' <summary>
    ''' Handshake from the reader back to the receive callback: set once the buffered text has been
    ''' taken, so the callback can stop blocking.
    ''' </summary>
    Public evntER1ClientDataPassed As New ManualResetEvent(False)
    ''' <summary>
    ''' subMain treats a value above 24 as a dead link and forces a reconnect; it is cleared at each
    ''' connection attempt and each disconnect.
    ''' </summary>
    Private intNoResponseCounter As Integer = 0
    ''' <summary>
    ''' Soft guard against overlapping exchanges: waiters give up after 1.5 s and go ahead anyway.
    ''' </summary>
    Private boolComInProgress As Boolean = False

    ''' <summary>
    ''' Returns the text gathered while waiting. It returns "" when not connected, when shutting
    ''' down, when the login fails, or when intTimeOut is 0, in which case the command is sent
    ''' without waiting for a reply.
    ''' </summary>
    Public Function ftnER1_SocketCommunicate(ByRef strCommand As String, ByRef strResponse As String, ByRef intTimeOut As Integer) As String

        Dim strResponseReceived As String = ""

        'never write the login password to the logs:
        Dim strCommandForLog As String = strCommand
        ' For example "Login abc" is logged as "Login ********"; every log line below uses this
        ' masked copy.
        If Left(strCommand, 6) = "Login " Then strCommandForLog = "Login ********"

        Try
            If classER1Client.Connected = True And boolShutDown = False Then
                ' Caps the wait for another exchange at 1500 ms, after which this call proceeds
                ' even if the other one is still running.
                Dim dateBoolComTimeOut As Date = Now.AddMilliseconds(1500)

                'wait for outstanding comm to finish if already in progress:
                Do While boolComInProgress And Now < dateBoolComTimeOut
                    frmDebug.subWriteLogs(" }}}}}}}}}}==== ER1 Com already in progress: " & strCommandForLog)
                    Thread.Sleep(25)
                Loop


                ' Cleared on both the normal path and the exception path below, so a failed call
                ' does not hold up later calls.
                boolComInProgress = True
                'ensure logged in
                If boolBotConnected = False Then
                    ' The nested calls made by ftnLogin arrive here with boolBotConnected already
                    ' True, so they do not re-enter ftnLogin.
                    ftnLogin()
                End If

                ' Rechecked because the login above may have failed and cleared boolBotConnected.
                ' A reply containing lowercase "login" is taken as the robot asking for
                ' credentials again, so ftnLogin runs once more after the exchange.
                If boolBotConnected = True And boolShutDown = False Then
                    'send command:
                    ftnSendCommandER1(strCommand)

                    'wait for response if any expected
                    If intTimeOut > 0 Then strResponseReceived = ftnWaitForExpectedResponse(strResponse, intTimeOut)

                    'check for disconnects:
                    If boolBotConnected = False Or InStr(strResponseReceived, "login") Then ftnLogin()


                    ' Debug trace of the elapsed time since the last move command, the masked
                    ' command and the raw reply.
                    If boolDebugER1IF Then
                        frmDebug.subWriteLogs(" }}}}}}}}}}==== " & ftnElapsedTime(tmiMoveInfo.timeMoveCommandSent))
                        frmDebug.subWriteLogs(" }}}}}}}}}}====     Sending to Bot:    " & strCommandForLog)
                        frmDebug.subWriteLogs(" }}}}}}}}}}====     Received From Bot: " & strResponseReceived)
                        frmDebug.subWriteLogs(" }}}}}}}}}}==== ")
                    End If
                End If

            End If
            ' Released here as well as in the Catch, so the guard never stays set after this
            ' function returns.
            boolComInProgress = False
        Catch ex As Exception
            boolComInProgress = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_SocketCommunicate")
        End Try

        Return strResponseReceived
    End Function

    ''' <summary>
    ''' Sends the password and expects "OK" within 1000 ms. On success it sends a fixed sequence of
    ''' setup commands and returns the reply to the final "sense objects on". It returns "" on
    ''' failure or exception.
    ''' </summary>
    Public Function ftnLogin() As String
        Dim strResponse As String

        Try
            boolBotConnected = True    'need to set this so the com functions knows we are logging in
            Dim strCommand As String = "Login " & strPassword
            ftnLogin = ftnER1_SocketCommunicate(strCommand, "OK", 1000)

            ' A reply such as "OK" has no "Login", so the link counts as connected; a reply
            ' echoing "Login" counts as a failure. An empty reply, as after a timeout, also has no
            ' "Login" and so also counts as connected.
            boolBotConnected = Not (InStr(ftnLogin, "Login") <> 0)
            If boolBotConnected Then
                'set up speech synthesizer:
                strResponse = "OK"

                'set up ER1
                ftnER1_SocketCommunicate("sense speech off", strResponse, 1000)
                ' Each setup command waits up to 1000 ms for "OK"; the values come from shared
                ' settings.
                ftnER1_SocketCommunicate("set collision detection off", strResponse, 1000)
                ftnER1_SocketCommunicate("set obstacle avoidance off", strResponse, 1000)
                ftnER1_SocketCommunicate("set linear velocity " & sngBotLinearVelocity, strResponse, 1000)
                ftnER1_SocketCommunicate("set angular velocity " & sngBotAngularVelocity, strResponse, 1000)
                ftnER1_SocketCommunicate("set power moving " & intPowerMoving, strResponse, 1000)
                ftnER1_SocketCommunicate("set power stopped " & intPowerStopped, strResponse, 1000)
                ftnER1_SocketCommunicate("sense objects on", strResponse, 1000)


                ' The three IR commands are sent only when boolEnableEvolutionIR_ER1 is set, with
                ' the threshold taken from intEvolution_IR_Threshold.
                If boolEnableEvolutionIR_ER1 Then ftnER1_SocketCommunicate("ir all threshold " & intEvolution_IR_Threshold, strResponse, 1000)
                If boolEnableEvolutionIR_ER1 Then ftnER1_SocketCommunicate("ir all flash 7 ", strResponse, 1000)                 'drop leds since not using these currently
                If boolEnableEvolutionIR_ER1 Then ftnER1_SocketCommunicate("sense ir", strResponse, 1000)
                ' "sense objects on" is sent a second time, and its reply becomes the login
                ' result.
                ftnLogin = ftnER1_SocketCommunicate("sense objects on", strResponse, 1000)

                strStatusDriving = "ER1 Logged In "
                frmDebug.subWriteLogs(" }}}}}}}}}}====     ER1 Log In Success    ")

            Else
                ' Failure path: the empty return value and the status text tell callers that no
                ' session exists.
                ftnLogin = ""
                strStatusDriving = "ER1 Not Logged In "
                frmDebug.subWriteLogs(" }}}}}}}}}}====     ER1 Log In Failed:    ")

            End If


        Catch ex As Exception
            ftnLogin = ""
            ' Clearing the flag makes the next ftnER1_SocketCommunicate call try to log in again.
            boolBotConnected = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnLogin")
        End Try
    End Function

    ''' <summary>
    ''' Only queues the command for the client loop and returns "" in every case. It does nothing
    ''' while boolSimulatedMovement is set or the socket is down.
    ''' </summary>
    Private Function ftnSendCommandER1(strCommand As String) As String

        'ftnSendCommandER1: Send a command
        '
        '1) clear any buffer that may have built up in the receive socket
        '2) hand the data to the client thread for sending
        '
        ftnSendCommandER1 = ""
        Try
            If classER1Client.Connected = True And boolShutDown = False And boolSimulatedMovement = False Then
                Try
                    ' Waits up to 10 ms, then takes and discards any leftover reply text, so the
                    ' wait that follows sees only the answer to this command. It also releases a
                    ' receive callback that may still be blocked.
                    ftnGetER1Response(10)

                    ' Clears the handshake just set by ftnGetER1Response, so the callback for the
                    ' new reply must wait for a real read.
                    evntER1ClientDataPassed.Reset()
                    strER1SendMessage = strCommand & vbCrLf
                    ' The flag is set before the event so the client loop sees it as soon as it
                    ' wakes.
                    boolER1DataWaitingToSend = True  ' trigger send
                    evntER1DataWaitingToSend.Set()

                Catch ex As Exception

                    ftnSendCommandER1 = ""
                End Try
                'rem ER1 use to call disconnect here
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendCommandER1 " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Gathers reply text in slices of at most 100 ms until the expected text appears, the timeout
    ''' passes, shutdown begins or the socket reports an error. With intTimeOut 1000 it waits in 100
    ''' ms slices over about 1 s; with 50 it waits in one 50 ms slice.
    ''' </summary>
    Public Function ftnWaitForExpectedResponse(ByRef strTextToWaitFor As String, ByRef intTimeOut As Integer) As String
        'waits a maximum of intTimeOut
        Dim intSleep As Short
        Dim timeNow As Date
        Dim timeExpire As Date

        ftnWaitForExpectedResponse = ""
        Try
            If classER1Client.Connected Then

                timeNow = Now()
                timeExpire = timeNow.AddMilliseconds(intTimeOut)
                ' Bounded at 100, so the conversion to Short stays in range for any positive
                ' timeout.
                intSleep = CShort(Math.Min(100, intTimeOut))

                Do
                    ' Each slice can return early when a reply is signalled, or add "" when
                    ' nothing arrived.
                    ftnWaitForExpectedResponse &= ftnGetER1Response(intSleep)
                Loop Until Now > timeExpire Or InStr(ftnWaitForExpectedResponse, strTextToWaitFor) Or boolShutDown Or classER1Client.boolErrorDetected
                ' Appended so callers can see the socket failure in the returned text.
                If classER1Client.boolErrorDetected Then ftnWaitForExpectedResponse &= " COM ERROR"

                'give a warning:
                If Now > timeExpire Then
                    ' The warning includes the partial reply, which helps show whether the robot
                    ' answered something else.
                    frmDebug.subWriteLogs(ftnElapsedTime(tmiMoveInfo.timeMoveCommandSent) & "  WARNING: Bot Communication Timeout while waiting for response: " & strTextToWaitFor & " /// Actual Response = " & ftnWaitForExpectedResponse)
                End If
            Else
                ' Clearing boolBotConnected makes the next exchange attempt a fresh login.
                ftnWaitForExpectedResponse = "COM ERROR"
                frmDebug.subWriteLogs(" :  WARNING - Bot not connected")
                strStatusDriving = ":  WARNING - Bot not connected"
                boolBotConnected = False
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnWaitForExpectedResponse " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Waits up to intTimeOut ms for the signal that a complete reply has arrived, then takes
    ''' whatever is buffered. After a timeout that may be partial text or "". With 0 it takes the
    ''' buffer without waiting.
    ''' </summary>
    Public Function ftnGetER1Response(ByRef intTimeOut As Integer) As String
        ftnGetER1Response = ""
        Try
            If intTimeOut > 0 Then evntER1DataReceived.WaitOne(intTimeOut)
            ' Reset before reading, so the next call waits for new data and not for this signal.
            evntER1DataReceived.Reset()
            ftnGetER1Response = strER1ReceiveMessage
            strER1ReceiveMessage = ""
            ' Lets subReceiveCallback stop blocking and continue receiving.
            evntER1ClientDataPassed.Set()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetER1Response " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The shared Connected and boolErrorDetected flags are read by the module functions above; the
    ''' instance methods run the connect-and-send loop.
    ''' </summary>
    Public Class classER1Client

        Public Shared evntConnectDone As New ManualResetEvent(False)       ' signals server has accepted
        ''' <summary>
        ''' Set from the socket state in subConnectCallback and cleared by subDisconnect.
        ''' </summary>
        Public Shared Connected As Boolean = False
        ''' <summary>
        ''' Set by any send or receive failure, or by a zero-byte read; it ends the send loop and
        ''' leads to a reconnect.
        ''' </summary>
        Public Shared boolErrorDetected As Boolean = False

        ''' <summary>
        ''' Each pass builds a new socket, connects with a 1.5 s limit, starts the receive chain and
        ''' forwards queued commands. It keeps this up until an error, shutdown, a disconnect or
        ''' deselection of the ER1, then disconnects and starts over.
        ''' </summary>
        Public Sub subMain()

            Try

                Do While boolShutDown = False
                    Connected = False
                    boolErrorDetected = False
                    intNoResponseCounter = 0
                    Dim ER1ClientSocket As Net.Sockets.Socket = Nothing
                    Try

                    Dim socketIPEndPoint As New Net.IPEndPoint(ipRobot_IPAddress, intRobot_Port)
                    'set up the ipAddress
                    'ER1 changes are to 1) set a receive timeout, 2) set send timeout
                    'ER1 added to disconnect, receive timeout
                    ER1ClientSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    ' Receive and send timeouts in milliseconds.
                    ER1ClientSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, 1500)
                    ER1ClientSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.SendTimeout, 1500)
                    ER1ClientSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, 1)
                    ER1ClientSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.DontLinger, True)

                    ' When the ER1 is not selected, each pass only builds and disposes a socket,
                    ' paced by the sleeps in subDisconnect.
                    If boolER1Selected = True And Connected = False And boolErrorDetected = False And boolShutDown = False Then
                        Thread.Sleep(100)
                        evntConnectDone.Reset()
                        ER1ClientSocket.BeginConnect(socketIPEndPoint, New AsyncCallback(AddressOf subConnectCallback), ER1ClientSocket)
                        ' If the callback never sets the event, for example after a refused
                        ' connect, Connected stays False and the send loop below is skipped.
                        evntConnectDone.WaitOne(1500)
                        If Connected = True Then subReceive(ER1ClientSocket)   'ER1 - must spin this up immediately as it sends welcome msg
                    End If

                    intNoResponseCounter = 0

                    Do While Connected = True And boolErrorDetected = False And boolShutDown = False And boolER1Selected = True
                        'wait for data to send
                        evntER1DataWaitingToSend.WaitOne(1000)
                        evntER1DataWaitingToSend.Reset()
                        ' The flag is cleared before sending, so a command queued during the send
                        ' is picked up on the next pass.
                        If boolER1DataWaitingToSend = True And boolErrorDetected = False And boolShutDown = False Then
                            boolER1DataWaitingToSend = False
                            subSend(ER1ClientSocket, strER1SendMessage)
                            'ER1 check for timeouts
                            If intNoResponseCounter > 24 Then
                                boolErrorDetected = True   'just disconnect and try reconnecting again
                            End If
                        End If
                    Loop
                    ' Reached whenever the loop ends; the outer loop then builds a new socket.
                    subDisconnect(ER1ClientSocket)
                    Catch ex As Exception
                        frmDebug.subWriteLogs(" EXCEPTION in subMain (modIF_ER1_AClient")
                        subDisconnect(ER1ClientSocket)
                    End Try
                Loop
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION in subMain (modIF_ER1_AClient")
            End Try
        End Sub

        ''' <summary>
        ''' Shuts down both directions, disconnects and disposes, with about 1.5 s of pauses on a
        ''' connected socket. reuseSocket is passed True unless shutting down.
        ''' </summary>
        Private Sub subDisconnect(ByRef client As Net.Sockets.Socket)
            Try
                Connected = False
                intNoResponseCounter = 0
                If client IsNot Nothing Then
                    If client.Connected = True Then
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        Thread.Sleep(500)
                        client.Disconnect(Not boolShutDown) 'was true
                        Thread.Sleep(500)
                    End If
                    client.Dispose()
                End If
                Thread.Sleep(500)
            Catch ex As Exception
                ' A failed disconnect is flagged as an error so the next pass starts cleanly.
                Connected = False
                boolErrorDetected = True
                Thread.Sleep(500)
                frmDebug.subWriteLogs(" EXCEPTION in subDisconnect (modIF_ER1_AClient")
            End Try

        End Sub

        ''' <summary>
        ''' Completes BeginConnect. The event is set only when the socket reports a connection, so
        ''' on failure subMain waits out its full 1.5 s.
        ''' </summary>
        Private Shared Sub subConnectCallback(ByVal ar As System.IAsyncResult)
            'async callback from main:

            Try
                If boolErrorDetected = False And boolShutDown = False And ar IsNot Nothing Then
                    Dim client As Net.Sockets.Socket = CType(ar.AsyncState, Net.Sockets.Socket)
                    If client IsNot Nothing Then
                        If client.Connected = True And boolShutDown = False Then
                            client.EndConnect(ar)
                            evntConnectDone.Set()
                        End If
                        Connected = client.Connected
                    End If
                End If
            Catch ex As Exception
                boolErrorDetected = True
                Connected = False
                frmDebug.subWriteLogs(" EXCEPTION in subConnectCallback (modIF_ER1_AClient")
            End Try
        End Sub


        ''' <summary>
        ''' Starts the first receive with a fresh state object; every later receive is chained from
        ''' subReceiveCallback.
        ''' </summary>
        Private Shared Sub subReceive(ByVal client As Net.Sockets.Socket)
            If Connected = True And boolShutDown = False And boolErrorDetected = False And client IsNot Nothing Then
                Try
                    Dim stateObject As New typeSocketClass

                    stateObject.workSocket = client

                    client.BeginReceive(stateObject.byteReceiveBuffer, 0, 4096, 0, _
                                                                  New AsyncCallback(AddressOf subReceiveCallback), stateObject)

                Catch ex As Exception
                    boolErrorDetected = True
                    frmDebug.subWriteLogs(" EXCEPTION in subReceive (modIF_ER1_AClient")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Handles each received chunk, hands complete replies to the reader, and starts the next
        ''' receive on the same state object.
        ''' </summary>
        Private Shared Sub subReceiveCallback(ByVal ar As System.IAsyncResult)
            Dim bytesRead As Integer
            Dim client As Net.Sockets.Socket
            Dim stateObject As typeSocketClass

            Try
                If Connected = True And boolShutDown = False And boolErrorDetected = False And ar IsNot Nothing Then
                    stateObject = CType(ar.AsyncState, typeSocketClass)
                    client = stateObject.workSocket
                    ' A result of 0 bytes means the robot closed the connection.
                    bytesRead = client.EndReceive(ar)
                    ' Each callback extends the shared message; the reader clears it once read.

                    If Connected = True And boolErrorDetected = False And bytesRead > 0 And boolShutDown = False And client IsNot Nothing Then

                        ' Size guard against unbounded growth. For example, with a buffer whose
                        ' UBound is 4095 and 100 bytes read, data is kept only while the builder
                        ' holds fewer than 3995 characters.
                        If stateObject.sbReceivedData.Length < UBound(stateObject.byteReceiveBuffer) - bytesRead Then
                            ' Together with the next line, each chunk is stored as its ASCII text
                            ' followed by spaces.
                            stateObject.sbReceivedData.Append(System.Text.Encoding.ASCII.GetString(stateObject.byteReceiveBuffer, 0, bytesRead) + " ")
                            stateObject.sbReceivedData.Append(" ")
                            ' Text that would push the shared buffer past the bound stays in the
                            ' builder and is not passed on.
                            If strER1ReceiveMessage.Length + bytesRead < UBound(stateObject.byteReceiveBuffer) Then
                                strER1ReceiveMessage &= stateObject.sbReceivedData.ToString
                                stateObject.sbReceivedData.Clear()
                            End If
                        End If  'drop the buffer if receiving too much data, keep receiving and throwing away data forever if we get it (avoids lockups)

                        ' A reply counts as complete once the shared text is longer than 3
                        ' characters and holds a carriage return. The callback then blocks up to
                        ' 500 ms so the reader can take it before more data is appended.
                        If strER1ReceiveMessage.Length > 3 AndAlso InStr(strER1ReceiveMessage, vbCr) Then
                            stateObject.sbReceivedData.Clear()
                            evntER1DataReceived.Set()
                            evntER1ClientDataPassed.WaitOne(500)             'WAIT to make sure data read by receive port
                            evntER1ClientDataPassed.Reset()   'reset right away
                            stateObject.sbReceivedData.Clear()
                        End If
                    End If

                    ' A zero-byte read ends the receive chain, and the flag makes subMain
                    ' reconnect.
                    If bytesRead = 0 Then boolErrorDetected = True
                    If Connected = True And boolShutDown = False And boolErrorDetected = False And client IsNot Nothing Then
                        client.BeginReceive(stateObject.byteReceiveBuffer, 0, 4096, 0, New AsyncCallback(AddressOf subReceiveCallback), stateObject)
                    End If
                Else
                    ' A callback arriving after a disconnect or error is treated as an error.
                    boolErrorDetected = True
                End If
            Catch ex As Exception
                boolErrorDetected = True
                frmDebug.subWriteLogs(" EXCEPTION in subReceiveCallback (modIF_ER1_AClient")
            End Try
        End Sub

        ''' <summary>
        ''' Encodes the text as ASCII and starts an async send, then waits up to 300 ms for the send
        ''' callback. This keeps sends one at a time, though it returns after 300 ms regardless.
        ''' </summary>
        Private Sub subSend(ByVal ER1ClientSocket As Net.Sockets.Socket, ByVal strMessage As String)
            Dim send_data As Byte() = System.Text.Encoding.ASCII.GetBytes(strMessage)

            Try
                If Connected = True And boolErrorDetected = False And boolShutDown = False And ER1ClientSocket IsNot Nothing Then
                    ER1ClientSocket.BeginSend(send_data, 0, send_data.Length, 0, AddressOf subSendCallback, ER1ClientSocket)
                End If

            Catch ex As Exception
                boolErrorDetected = True
                frmDebug.subWriteLogs(" EXCEPTION in subSend (modIF_ER1_AClient")
            End Try
            evntER1DataSent.WaitOne(300)
            ' Reset so the next send waits for its own completion.
            evntER1DataSent.Reset()

        End Sub

        ''' <summary>
        ''' Finishes the send and releases subSend. On exception it still sets the event, so subSend
        ''' does not wait the full 300 ms, and it flags an error.
        ''' </summary>
        Private Sub subSendCallback(ByVal ar As System.IAsyncResult)
            Try
                If Connected = True And boolErrorDetected = False And boolShutDown = False And ar IsNot Nothing Then
                    Dim client As Net.Sockets.Socket = CType(ar.AsyncState, Net.Sockets.Socket)
                    client.EndSend(ar)
                    evntER1DataSent.Set()
                End If
            Catch ex As Exception
                evntER1DataSent.Set()
                boolErrorDetected = True
                frmDebug.subWriteLogs(" EXCEPTION in subSendCallback (modIF_ER1_AClient")
            End Try
        End Sub

    End Class
End Module
End Namespace
