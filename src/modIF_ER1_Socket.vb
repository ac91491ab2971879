' Talks to an ER1 robot over a TCP text protocol by passing one command and one reply at a time
' between caller code and a socket loop, using module-level strings and ManualResetEvents. A
' caller goes through ftnER1_SocketCommunicate, which logs in when needed, hands the command to
' ftnSendCommandER1 and then polls ftnWaitForExpectedResponse until the expected text, a timeout
' or a stop condition arrives. classER1Client.subMain owns the socket: it connects, starts the
' asynchronous receive chain, sends each queued command and rebuilds the connection after an
' error. Receive callbacks gather bytes into strER1ReceiveMessage, signal evntER1DataReceived,
' then pause until ftnGetER1Response has taken the text and signalled evntER1ClientDataPassed.
Imports System.Net
Imports System.Net.Sockets

Namespace TorreRio
Public Module modIF_ER1_Socket

    ''' <summary>
    ''' Outgoing command with its trailing CrLf, written by ftnSendCommandER1 and read by subMain;
    ''' it holds a single command at a time.
    ''' </summary>
    Public strER1SendMessage As String = ""
    ''' <summary>
    ''' Text received so far, built up by subReceiveCallback and emptied by ftnGetER1Response on
    ''' every read.
    ''' </summary>
    Public strER1ReceiveMessage As String = ""
    ''' <summary>
    ''' The event wakes subMain; the Boolean beside it tells a real send request apart from
    ''' subMain's 1000 ms wait simply timing out.
    ''' </summary>
    Public evntER1DataWaitingToSend As New Threading.ManualResetEvent(False)
    Public boolER1DataWaitingToSend As Boolean = False
    ''' <summary>
    ''' Set by subSendCallback; subSend waits on it for up to 300 ms.
    ''' </summary>
    Public evntER1DataSent As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set by subReceiveCallback once the gathered text holds a carriage return and more than three
    ''' characters.
    ''' </summary>
    Public evntER1DataReceived As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Handshake back to the receive callback, which waits on it for up to 500 ms before reading
    ''' further bytes.
    ''' </summary>
    Public evntER1ClientDataPassed As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' Reset to zero at the start and end of every connection; subMain raises boolErrorDetected
    ''' once it exceeds 24.
    ''' </summary>
    Private intNoResponseCounter As Integer = 0
    ''' <summary>
    ''' True while a "move done" wait is running or a move has not yet reported completion.
    ''' </summary>
    Private boolMoveInProgress As Boolean = False
    ''' <summary>
    ''' Set by a "stop" command, by any read containing "move done" or by a new move wait; while
    ''' True it ends any loop waiting for a move.
    ''' </summary>
    Private boolER1_MoveComplete As Boolean = False
    ''' <summary>
    ''' Copy of the text gathered so far during a move wait, refreshed on each poll when the
    ''' Evolution IRs are enabled.
    ''' </summary>
    Public strMoveResponseForEvolutionIRs As String = ""

    ''' <summary>
    ''' Returns the reply text, or "" when not connected, shutting down or when strResponse is empty
    ''' (the command is then sent without waiting). When not logged in, only a login is attempted
    ''' and the given command is not sent.
    ''' </summary>
    Function ftnER1_SocketCommunicate(ByRef strCommand As String, ByRef strResponse As String, ByRef inttimeOut As Integer) As String
        Dim strReceived As String = ""
        Try
            If classER1Client.Connected And Not boolShutDown Then
                If boolBotConnected = False Then
                    strStatusDriving = "ER1 Not Logged In "
                    TorreRioClass.subRedraw(tbpBotPose)
                    Call ftnLogin()
                Else
                    If boolShutDown Then : GoTo EmergencyExit : End If
                    ' Marking the move complete before sending a stop lets any move wait still in
                    ' progress leave its loop through the boolER1_MoveComplete test.
                    If strTypeOfMove = "stop" Then : boolER1_MoveComplete = True : End If
                    Call ftnSendCommandER1(strCommand)
                    If strResponse <> "" Then
                        strReceived = ftnWaitForExpectedResponse(strResponse, inttimeOut)
                    End If
                    ' A reply containing "login" is treated as a sign the session needs logging in
                    ' again, so the login sequence runs before returning.
                    If boolBotConnected = False Or InStr(strReceived, "login") <> 0 Then
                        Call ftnLogin()
                    End If
                    Dim strLogCommand As String = strCommand
                    ' Hides the password so it never reaches the logs.
                    If InStr(strCommand, "Login ") = 1 Then strLogCommand = "Login ****"
                    ' Both branches log the same four lines; the debug flag only chooses
                    ' subWriteLogs over subDebugLog.
                    If boolDebugER1IF Then
                        With frmDebug
                            .subWriteLogs(Color.Purple, " }}}}}}}}}}==== ")
                            .subWriteLogs(Color.Purple, " }}}}}}}}}}====     Sending to Bot:    " & strLogCommand)
                            .subWriteLogs(Color.Purple, " }}}}}}}}}}====     Received From Bot: " & strReceived)
                            .subWriteLogs(Color.Purple, " }}}}}}}}}}==== ")
                        End With
                    Else
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}==== ")
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}====     Sending to Bot:    " & strLogCommand)
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}====     Received From Bot: " & strReceived)
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}==== ")
                    End If
                End If
            End If
' Reached by the shutdown GoTo, so the function returns "" without logging.
EmergencyExit:
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnER1_SocketCommunicate")
        End Try
        Return strReceived
    End Function

    ''' <summary>
    ''' Setting boolBotConnected True first is required: ftnER1_SocketCommunicate calls ftnLogin
    ''' whenever the flag is False, so without it the Login command would never be sent. A reply
    ''' containing "Login" counts as a refusal. On success the robot is configured; the result is
    ''' the reply to the last "sense objects on", the refusal text, or "" after an exception.
    ''' </summary>
    Function ftnLogin() As String
        Dim strResponse As String = ""
        Try
            boolBotConnected = True
            strResponse = ftnER1_SocketCommunicate("Login " & strPassword, "OK", 1000)
            If InStr(strResponse, "Login") = 0 Then
                boolBotConnected = True
            Else
                boolBotConnected = False
            End If
            If boolBotConnected Then
                strStatusDriving = "ER1 Logged In "
                Call ftnER1_SocketCommunicate("sense speech off", "OK", 1000)
                Call ftnER1_SocketCommunicate("set collision detection off", "OK", 1000)
                Call ftnER1_SocketCommunicate("set obstacle avoidance off", "OK", 1000)
                Call ftnER1_SocketCommunicate("set linear velocity " & sngBotLinearVelocity, "OK", 1000)
                Call ftnER1_SocketCommunicate("set angular velocity " & sngBotAngularVelocity, "OK", 1000)
                Call ftnER1_SocketCommunicate("set power moving " & intPowerMoving, "OK", 1000)
                Call ftnER1_SocketCommunicate("set power stopped " & intPowerStopped, "OK", 1000)
                Call ftnER1_SocketCommunicate("sense objects on", "OK", 1000)
                ' The three IR setup commands are sent only when the Evolution IRs are enabled.
                If boolEnableEvolutionIR_ER1 Then
                    Call ftnER1_SocketCommunicate("ir all threshold " & intEvolution_IR_Threshold, "OK", 1000)
                End If
                If boolEnableEvolutionIR_ER1 Then
                    Call ftnER1_SocketCommunicate("ir all flash 7 ", "OK", 1000)
                End If
                If boolEnableEvolutionIR_ER1 Then
                    Call ftnER1_SocketCommunicate("sense ir", "OK", 1000)
                End If
                ' The same command is sent again here so that its reply becomes the function's
                ' result.
                strResponse = ftnER1_SocketCommunicate("sense objects on", "OK", 1000)
            End If
        Catch ex As Exception
            strResponse = ""
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnLogin")
        End Try
        Return strResponse
    End Function

    ''' <summary>
    ''' Queues rather than sends: it stores the command with CrLf and raises the flag and event that
    ''' subMain waits on. Nothing is queued when disconnected, shutting down or when movement is
    ''' simulated; the result is always "".
    ''' </summary>
    Private Function ftnSendCommandER1(ByVal strCommand As String) As String
        Dim strTemp As String = ""
        Try
            If classER1Client.Connected And Not boolShutDown And Not boolSimulatedMovement Then
                Try
                    ' Cleared so the receive callback waits for a fresh read of the coming reply,
                    ' not for a signal left over from an earlier one.
                    evntER1ClientDataPassed.Reset()
                    strER1SendMessage = strCommand & ControlChars.CrLf
                    boolER1DataWaitingToSend = True
                    evntER1DataWaitingToSend.Set()
                Catch exSend As Exception
                    strTemp = ""
                End Try
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnSendCommandER1")
        End Try
        Return strTemp
    End Function

    ''' <summary>
    ''' Concatenates every chunk read until the expected text appears or the timeout passes. For
    ''' example, a 1000 ms timeout gives polls of up to 100 ms each, about ten before the end time.
    ''' Move waits also end on boolStop, completion or a detected or predicted collision. When the
    ''' socket is not connected it returns "COM ERROR" and marks the bot not connected.
    ''' </summary>
    Public Function ftnWaitForExpectedResponse(ByRef strTextToWaitFor As String, ByRef inttimeOut As Integer) As String
        Dim strResponse As String = ""
        Try
            If classER1Client.Connected Then
                Dim datEndTime As Date = Now.AddMilliseconds(inttimeOut)
                ' A zero or negative timeout gives a poll time that ftnGetER1Response treats as
                ' "don't wait".
                Dim shortPollTime As Short = Math.Min(100, inttimeOut)
                ' A wait counts as a move wait only when the expected text contains "move done".
                Dim boolMove As Boolean = (InStr(strTextToWaitFor, "move done") > 0)
                ' Saved so ftnCollisionDetect can restore the thread priority after raising it.
                Dim intPriority As Short = Threading.Thread.CurrentThread.Priority
                ' A new move wait while an earlier one is still marked in progress sets the
                ' completion flag to end that wait, then gives it up to 300 ms to clear
                ' boolMoveInProgress, checking bumpers every 25 ms.
                If boolMove And boolMoveInProgress Then
                    boolER1_MoveComplete = True
                    Dim datComplete As Date = Now.AddMilliseconds(300)
                    While Now < datComplete And boolMoveInProgress
                        Call ftnCollisionDetect(intPriority)
                        If boolCollisionDetected Then : GoTo EmergencyExit : End If
                        Threading.Thread.Sleep(25)
                    End While
                    boolER1_MoveComplete = False
                End If
                ' From here until the end-of-wait update, boolMoveInProgress records whether this
                ' is a move wait.
                boolMoveInProgress = boolMove
                Do
                    strResponse &= ftnGetER1Response(shortPollTime)
                    If boolMove And Not boolCollisionDetected Then
                        strResponse &= ftnCollisionDetect(intPriority)
                        ' The map is updated on every poll of a move unless a collision was just
                        ' detected.
                        If Not boolCollisionDetected Then : Call subUpdateMapDuringMove() : End If
                        If boolEnableEvolutionIR_ER1 Then : strMoveResponseForEvolutionIRs = strResponse : End If
                    End If
                Loop Until Now > datEndTime Or InStr(strResponse, strTextToWaitFor) > 0 _
                                    Or boolShutDown Or _
                                         (boolMove And (boolStop Or boolER1_MoveComplete Or boolCollisionDetected Or boolCollisionPredicted)) Or classER1Client.boolErrorDetected = True
                If classER1Client.boolErrorDetected Then : strResponse &= " COM ERROR" : End If
                ' After a timeout, one last read of up to 100 ms is made; move waits get "com
                ' timeout" appended so callers can tell a timeout from a completed move.
                If Now > datEndTime Then
                    strResponse &= ftnGetER1Response(100)
                    frmDebug.subWriteLogs(Color.Purple, ftnElapsedTime(timeMoveCommandSent) & "  WARNING: Bot Communication Timeout while waiting for response: " & strTextToWaitFor & " /// Actual Response = " & strResponse)
                    If boolMove Then : strResponse &= "com timeout"
                    End If
                End If
                ' A reply without a carriage return is an incomplete line, so one more short read
                ' is tried unless a move has already completed.
                If strResponse <> "" And InStr(strResponse, ControlChars.Cr) = 0 And Not (boolMove And boolER1_MoveComplete) Then 'keep polling for good measure
                    strResponse &= ftnGetER1Response(10)
                End If
                If boolMove And Not boolCollisionDetected And Not boolER1_MoveComplete Then
                    If InStr(strResponse, "OK") = 0 Then
                        strResponse &= ftnGetER1Response(10)
                    End If
                End If
                ' Recomputed from this response alone, so a completion flag set by a stop or by
                ' earlier reads is cleared unless the text here contains "move done".
                boolER1_MoveComplete = (InStr(strResponse, "move done") > 0)
                boolMoveInProgress = boolMove And Not boolER1_MoveComplete
            Else
                strResponse = "COM ERROR"
                frmDebug.subWriteLogs(Color.Red, " :  WARNING - Bot not connected")
                strStatusDriving = ":  WARNING - Bot not connected"
                TorreRioClass.subRedraw(tbpBotPose)
                boolBotConnected = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnWaitForExpectedResponse")
        End Try
' A collision during the 300 ms window jumps here with strResponse still "", leaving
' boolER1_MoveComplete True.
EmergencyExit:
        Return strResponse
    End Function

    ''' <summary>
    ''' Does nothing unless bumper switches are enabled; otherwise it runs ftnCheckForCollision at
    ''' Highest priority, restores the caller's priority, stores the result in boolCollisionDetected
    ''' and returns strGetDigital, which the move wait appends to its reply.
    ''' </summary>
    Public Function ftnCollisionDetect(ByVal intPriority As Short) As String
        Try
            If boolEnableBumperSwitches_ER1 Then
                Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
                boolCollisionDetected = ftnCheckForCollision()
                Threading.Thread.CurrentThread.Priority = intPriority
                Return strGetDigital
            Else
                Return ""
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnCollisionCheck")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Waits up to inttimeOut ms for the receive callback's signal (no wait when zero or negative),
    ''' then takes whatever text is present, which may be partial or empty. It clears the shared
    ''' string and releases the receive callback. The move-complete flag is only ever set here,
    ''' never cleared.
    ''' </summary>
    Public Function ftnGetER1Response(ByRef inttimeOut As Integer) As String
        Dim strTemp As String = ""
        Try
            If inttimeOut > 0 Then : evntER1DataReceived.WaitOne(inttimeOut) : End If
            ' Reset before reading so the next call waits for new data instead of passing straight
            ' through.
            evntER1DataReceived.Reset()
            strTemp = strER1ReceiveMessage
            strER1ReceiveMessage = ""
            evntER1ClientDataPassed.Set()
            boolER1_MoveComplete = InStr(strTemp, "move done") > 0 Or _
                                                boolER1_MoveComplete
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetER1Response")
        End Try
        Return strTemp
    End Function

    ''' <summary>
    ''' Keeps only character codes 32 to 126; for example "OK" followed by CrLf becomes "OK", and
    ''' tabs or non-ASCII characters are dropped.
    ''' </summary>
    Private Sub subRemoveNonPrintable(ByRef strText As String)
        Dim textDestination As Char() = strText.ToCharArray()
        strText = ""
        Dim intToAdd As Integer
        For Each i As Char In textDestination
            intToAdd = Convert.ToInt32(i)
            If intToAdd < 127 And intToAdd > 31 Then
                strText &= i.ToString
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Its shared Connected and boolErrorDetected flags are also read by the module's functions to
    ''' decide whether to send or wait.
    ''' </summary>
    Public Class classER1Client
        Public Shared evntConnectDone As New Threading.ManualResetEvent(False)
        Public Shared Connected As Boolean = False
        Public Shared boolErrorDetected As Boolean = False

        ''' <summary>
        ''' Runs until boolShutDown: each pass builds a new TCP socket, connects with a 1500 ms
        ''' limit, starts receiving and then sends queued commands until an error, disconnection,
        ''' shutdown or ER1 deselection ends the inner loop, after which the socket is closed and
        ''' the next pass reconnects.
        ''' </summary>
        Public Sub subMain()
            Try
                While Not boolShutDown
                    Connected = False
                    boolErrorDetected = False
                    intNoResponseCounter = 0

                    Dim server As New IPEndPoint(ipRobot_IPAddress, intRobot_Port)
                    Dim client As New Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, _
                                                     Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

                    ' Timeouts of 1500 ms for blocking calls, address reuse and no linger on
                    ' close.
                    client.SetSocketOption(Sockets.SocketOptionLevel.Socket, Sockets.SocketOptionName.ReceiveTimeout, 1500)
                    client.SetSocketOption(Sockets.SocketOptionLevel.Socket, Sockets.SocketOptionName.SendTimeout, 1500)
                    client.SetSocketOption(Sockets.SocketOptionLevel.Socket, Sockets.SocketOptionName.ReuseAddress, 1)
                    client.SetSocketOption(Sockets.SocketOptionLevel.Socket, Sockets.SocketOptionName.DontLinger, True)

                    ' Connected and boolErrorDetected were just reset, so in practice only ER1
                    ' selection and shutdown decide whether to connect.
                    If boolER1Selected And Not Connected And Not boolErrorDetected And Not boolShutDown Then
                        Threading.Thread.Sleep(100)
                        evntConnectDone.Reset()
                        client.BeginConnect(server, AddressOf subConnectCallback, client)
                        ' A failed connect leaves Connected False, so the inner loop is skipped
                        ' and the pass goes straight to disconnecting.
                        evntConnectDone.WaitOne(1500)
                        If Connected Then : subReceive(client) : End If
                    End If

                    intNoResponseCounter = 0
                    While Connected And Not boolErrorDetected And Not boolShutDown And boolER1Selected
                        ' The 1000 ms limit makes the loop recheck its exit conditions at least
                        ' once a second even with nothing to send.
                        evntER1DataWaitingToSend.WaitOne(1000)
                        evntER1DataWaitingToSend.Reset()

                        If Not boolER1DataWaitingToSend Or boolErrorDetected Or boolShutDown Then : Continue While : End If
                        boolER1DataWaitingToSend = False
                        subSend(client, strER1SendMessage)

                        If intNoResponseCounter > 24 Then
                            boolErrorDetected = True
                        End If
                    End While
                    ' Each pass disposes its socket, so the next pass always connects with a fresh
                    ' one.
                    subDisconnect(client)
                End While
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subMain (modIF_ER1_AClient")
            End Try
        End Sub

        ''' <summary>
        ''' Passes Not boolShutDown to Disconnect, so the socket is marked reusable except during
        ''' shutdown. The 500 ms sleep at the end runs on every call, so each reconnect pass, even
        ''' when the ER1 is not selected, takes at least half a second. Any exception marks the
        ''' connection as failed.
        ''' </summary>
        Private Sub subDisconnect(ByRef client As Sockets.Socket)
            Try
                Connected = False
                intNoResponseCounter = 0
                If client IsNot Nothing Then
                    If client.Connected Then
                        client.Shutdown(Sockets.SocketShutdown.Both)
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
                Threading.Thread.Sleep(500)
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subDisconnect (modIF_ER1_AClient")
            End Try
        End Sub

        ''' <summary>
        ''' EndConnect and the done signal happen only when the socket reports itself connected;
        ''' otherwise subMain waits out its full 1500 ms.
        ''' </summary>
        Private Shared Sub subConnectCallback(ByVal ar As IAsyncResult)
            Try
                If Not boolErrorDetected And Not boolShutDown Then
                    If ar Is Nothing Then : Exit Sub : End If
                    Dim client As Socket = CType(ar.AsyncState, Socket)
                    If client Is Nothing Then : Exit Sub : End If
                    If client.Connected And Not boolShutDown Then
                        client.EndConnect(ar)
                        evntConnectDone.Set()
                    End If
                    Connected = client.Connected
                End If
            Catch ex As Exception
                boolErrorDetected = True
                Connected = False
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subConnectCallback (modIF_ER1_AClient")
            End Try
        End Sub

        ''' <summary>
        ''' Starts the receive chain with a new typeSocketClass state holding the socket and buffer;
        ''' subReceiveCallback re-arms it, so one receive is outstanding at a time.
        ''' </summary>
        Private Shared Sub subReceive(ByVal client As Sockets.Socket)
            If Not Connected Or boolShutDown Or boolErrorDetected Then : Exit Sub : End If
            If client Is Nothing Then : Exit Sub : End If
            Try
                Dim readSocket As New typeSocketClass()
                readSocket.workSocket = client
                client.BeginReceive(readSocket.byteReceiveBuffer, 0, 4096, Net.Sockets.SocketFlags.None, AddressOf subReceiveCallback, readSocket)
            Catch ex As Exception
                boolErrorDetected = True
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subReceive (modIF_ER1_AClient")
            End Try
        End Sub

        Private Shared Sub subReceiveCallback(ByVal ar As IAsyncResult)
            Try
                If Connected And Not boolShutDown And Not boolErrorDetected And Not ar Is Nothing Then
                    Dim intRecvSize As Integer
                    Dim client As Socket
                    Dim readSocket As typeSocketClass = CType(ar.AsyncState, typeSocketClass)
                    client = readSocket.workSocket
                    intRecvSize = client.EndReceive(ar)
                    ' Zero bytes means the remote end closed the connection; the error flag ends
                    ' subMain's inner loop so it reconnects.
                    If intRecvSize = 0 Then boolErrorDetected = True
                    ' A complete line still waiting here was never collected, so it is dropped and
                    ' the new bytes start a fresh message.
                    If InStr(strER1ReceiveMessage, ControlChars.Cr) <> 0 Then strER1ReceiveMessage = ""
                    If Connected And Not boolErrorDetected And intRecvSize > 0 And Not boolShutDown And Not client Is Nothing Then
                        ' Bytes are added only while the gathered lengths stay below the buffer's
                        ' upper bound; otherwise this chunk is discarded.
                        If readSocket.sbReceivedData.Length < UBound(readSocket.byteReceiveBuffer) - intRecvSize Then
                            readSocket.sbReceivedData.Append(System.Text.Encoding.ASCII.GetString(readSocket.byteReceiveBuffer, 0, intRecvSize) & " ")
                            readSocket.sbReceivedData.Append(" ")
                            If strER1ReceiveMessage.Length + intRecvSize < UBound(readSocket.byteReceiveBuffer) Then
                                strER1ReceiveMessage = strER1ReceiveMessage & readSocket.sbReceivedData.ToString
                                readSocket.sbReceivedData.Clear()
                            End If
                        End If
                        ' Once a full line is present the reader is signalled and given up to 500
                        ' ms to take it before more bytes are read.
                        If strER1ReceiveMessage.Length > 3 AndAlso InStr(strER1ReceiveMessage, ControlChars.Cr) <> 0 Then
                            readSocket.sbReceivedData.Clear()
                            evntER1DataReceived.Set()
                            evntER1ClientDataPassed.WaitOne(500)
                            evntER1ClientDataPassed.Reset()
                            readSocket.sbReceivedData.Clear()
                        End If
                    End If
                    ' Re-arms the next receive only while the connection is still healthy;
                    ' otherwise the chain stops until subMain reconnects.
                    If Connected And Not boolShutDown And Not boolErrorDetected And Not client Is Nothing Then
                        client.BeginReceive(readSocket.byteReceiveBuffer, 0, 4096, Net.Sockets.SocketFlags.None, AddressOf subReceiveCallback, readSocket)
                    End If
                Else
                    ' A callback arriving after disconnection, shutdown or an error marks the
                    ' connection as failed.
                    boolErrorDetected = True
                End If
            Catch ex As Exception
                boolErrorDetected = True
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subReceiveCallback (modIF_ER1_AClient")
            End Try
        End Sub

        ''' <summary>
        ''' Encodes the command as ASCII and starts an asynchronous send, then blocks up to 300 ms
        ''' for subSendCallback and resets the event so the next send waits anew.
        ''' </summary>
        Private Sub subSend(ByVal ER1ClientSocket As Socket, ByVal strMessage As String)
            Dim byteSend() As Byte = System.Text.Encoding.ASCII.GetBytes(strMessage)
            Try
                If Connected And Not boolErrorDetected And Not boolShutDown Then
                    If ER1ClientSocket IsNot Nothing Then
                        ER1ClientSocket.BeginSend(byteSend, 0, byteSend.Length, Net.Sockets.SocketFlags.None, _
                                                    AddressOf subSendCallback, ER1ClientSocket)
                    End If
                End If
            Catch ex As Exception
                boolErrorDetected = True
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subSend (modIF_ER1_AClient")
            End Try
            evntER1DataSent.WaitOne(300)
            evntER1DataSent.Reset()
        End Sub

        ''' <summary>
        ''' Signals completion after EndSend, and also on an exception so subSend does not sit out
        ''' the whole 300 ms.
        ''' </summary>
        Private Sub subSendCallback(ByVal ar As IAsyncResult)
            Try
                If Connected And Not boolErrorDetected And Not boolShutDown Then
                    If ar Is Nothing Then : Exit Sub : End If
                    Dim client As Socket = CType(ar.AsyncState, Socket)
                    client.EndSend(ar)
                    evntER1DataSent.Set()
                End If
            Catch ex As Exception
                evntER1DataSent.Set()
                boolErrorDetected = True
                frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subSendCallback (modIF_ER1_AClient")
            End Try
        End Sub
    End Class

End Module
End Namespace
