Namespace TorreRio
Module modRccClient
    ''' <summary>
    ''' Single-slot outbox: a command queued before subMain picks up the previous one replaces it.
    ''' </summary>
    Public strRccSendMessage As String = ""
    ''' <summary>
    ''' Text received but not yet taken by ftnGetTextRcc; it is appended and drained under
    ''' objRccReceiveLock and stays below the receive buffer's upper bound.
    ''' </summary>
    Public strRccReceiveMessage As String = ""
    Public evntRccDataWaitingToSend As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Checked together with the event, because subMain's wait on that event also ends after 1 s
    ''' when no request has come.
    ''' </summary>
    Public booRccDataWaitingToSend As Boolean = False
    ''' <summary>
    ''' Set by subSendCallback; subSend waits on it for at most 300 ms per message.
    ''' </summary>
    Public evntRccDataSent As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set by the receive callback when a line holding a CR is pending and a reader is waiting;
    ''' ftnGetTextRcc waits on it.
    ''' </summary>
    Public evntRccDataReceived As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set by ftnGetTextRcc after it takes non-empty text, which releases the receive callback from
    ''' its 500 ms wait.
    ''' </summary>
    Public evntRccClientDataPassed As New System.Threading.ManualResetEvent(False)
    Private intNoResponseCounter As Integer = 0
    ''' <summary>
    ''' True only while ftnGetTextRcc is reading, so the receive callback hands text over only when
    ''' a reader is present.
    ''' </summary>
    Private boolWaitingForData As Boolean = False
    ''' <summary>
    ''' Setting this from any path ends subMain's send loop and forces a disconnect and reconnect;
    ''' subMain clears it at the start of each attempt.
    ''' </summary>
    Private boolErrorDetected As Boolean = False
    Private ReadOnly objRccReceiveLock As New Object

    ''' <summary>
    ''' Starts the Robot Control Center, the program strRccProgram names, unless an "er1" process
    ''' runs already. True when it runs.
    ''' </summary>
    Public Function ftnStartRcc() As Boolean
        Try
            If Process.GetProcessesByName("er1").Length = 0 Then Process.Start(strRccProgram)
            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnStartRcc :  " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when not connected, during shutdown, on an exception, or when
    ''' strResponse is empty. Otherwise it returns all the text gathered while waiting, which can
    ''' hold more than the expected response or, after a timeout, lack it entirely.
    ''' </summary>
    Public Function ftnRcc_Communicate(strCommand As String, strResponse As String, intTimeOut As Integer) As String
        Dim strReply As String = ""
        Try
            If classRccClient.Connected = True And boolShutDown = False Then
                ftnSendCommandRcc(strCommand)
                If strResponse <> "" Then
                    strReply = ftnWaitForExpectedResponseRcc(strResponse, intTimeOut)
                End If
                If boolDebugER1IF = True Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnRcc_Communicate:  sent =      " & strCommand)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnRcc_Communicate:  received =  " & strReply)
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnRcc_Communicate :  " & ex.ToString)
        End Try
        Return strReply
    End Function

    ''' <summary>
    ''' Only queues the command with CR LF appended for subMain to send; the return value is always
    ''' empty.
    ''' </summary>
    Public Function ftnSendCommandRcc(strCommand As String) As String
        Dim strReply As String = ""

        Try
            If classRccClient.Connected = True And boolShutDown = False Then
                evntRccClientDataPassed.Reset()
                strRccSendMessage = strCommand & vbCrLf
                booRccDataWaitingToSend = True
                evntRccDataWaitingToSend.Set()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendCommandRcc :  " & ex.ToString)
            strReply = ""
        End Try
        Return strReply
    End Function

    Public Function ftnWaitForExpectedResponseRcc(strTextToWaitFor As String, intTimeOut As Integer) As String
        Dim strMessageReceived As String = ""
        Dim datStopTime As DateTime
        Try
            ' Text accumulates across passes because a reply can arrive in pieces. Each pass can
            ' wait up to 150 ms, so the loop can run past intTimeOut; with 1000 ms and no data it
            ' makes about seven passes.
            datStopTime = Now.AddMilliseconds(intTimeOut)
            Do
                strMessageReceived = strMessageReceived + ftnGetTextRcc(150)
            Loop Until Now > datStopTime Or InStr(strMessageReceived, strTextToWaitFor) <> 0 Or boolStop = True Or boolShutDown = True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnWaitForExpectedResponseRcc :  " & ex.ToString)
        End Try
        Return strMessageReceived
    End Function

    Public Function ftnGetTextRcc(intTimeOut As Integer) As String
        Dim strReply As String = ""
        Try
            If classRccClient.Connected = True And boolShutDown = False Then
                boolWaitingForData = True
                ' A timeout of zero or less skips the wait and only drains whatever text is
                ' pending.
                If intTimeOut > 0 Then
                    evntRccDataReceived.WaitOne(intTimeOut)
                End If
                ' Reading and clearing under the lock means no text can be appended between the
                ' two steps.
                SyncLock objRccReceiveLock
                    strReply = strRccReceiveMessage
                    strRccReceiveMessage = ""
                End SyncLock
                boolWaitingForData = False
                ' Resetting here makes the next call wait for a new signal instead of returning at
                ' once on this one.
                evntRccDataReceived.Reset()
                If strReply <> "" Then
                    ' Releases the receive callback from its 500 ms hand-off wait.
                    evntRccClientDataPassed.Set()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetTextRcc :  " & ex.ToString)
        End Try
        Return strReply
    End Function

    ''' <summary>
    ''' subMain loops until boolShutDown is set or an exception escapes, so the module's callers
    ''' depend on it running on another thread. The shared Connected flag decides whether they send
    ''' or read at all.
    ''' </summary>
    Public Class classRccClient
        Public Shared evntConnectDone As New Threading.ManualResetEvent(False)
        Public Shared Connected As Boolean = False

        Public Sub subMain()
            Dim RccClientIPEndPoint As System.Net.IPEndPoint
            Dim RccClientSocket As System.Net.Sockets.Socket

            Try
                While boolShutDown = False
                    Connected = False

                    ' subDisconnect always leaves boolErrorDetected True, so it has to be cleared
                    ' here or no later attempt would connect.
                    boolErrorDetected = False
                    intNoResponseCounter = 0

                    RccClientIPEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse("127.0.0.1"), 9000)
                    RccClientSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                    ' Blocking sends and receives on this socket time out after 1.5 s.
                    RccClientSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveTimeout, 1500)
                    RccClientSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendTimeout, 1500)
                    RccClientSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, 1)
                    RccClientSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.DontLinger, True)

                    If Connected = False And boolErrorDetected = False And boolShutDown = False Then
                        Threading.Thread.Sleep(100)
                        evntConnectDone.Reset()
                        ' The connect callback sets evntConnectDone only on success, so a failed
                        ' attempt waits the full 1500 ms. Adding the 100 ms sleep and
                        ' subDisconnect's two 500 ms sleeps, a refused connection is retried about
                        ' every 2.6 s.
                        RccClientSocket.BeginConnect(RccClientIPEndPoint, AddressOf subConnectCallback, RccClientSocket)
                        evntConnectDone.WaitOne(1500)

                        If Connected = True And boolShutDown = False Then
                            ' Starts the receive chain, which re-arms itself in
                            ' subReceiveCallback.
                            subReceive(RccClientSocket)
                        End If
                    End If
                    intNoResponseCounter = 0
                    While Connected = True And boolErrorDetected = False And boolShutDown = False
                        Dim message As String
                        ' Wakes on a queued command or after 1 s, so a shutdown or a dropped
                        ' connection is noticed even when nothing is sent.
                        evntRccDataWaitingToSend.WaitOne(1000)
                        evntRccDataWaitingToSend.Reset()
                        If booRccDataWaitingToSend = True And boolErrorDetected = False And boolShutDown = False Then
                            booRccDataWaitingToSend = False
                            message = strRccSendMessage

                            subSend(RccClientSocket, message)

                            If intNoResponseCounter > 2 Then
                                boolErrorDetected = True
                            End If
                        End If
                        Threading.Thread.Sleep(10)
                        ' Refreshing from the socket means a drop ends this loop and leads to
                        ' subDisconnect and a new attempt.
                        Connected = RccClientSocket.Connected
                    End While
                    subDisconnect(RccClientSocket)
                End While
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subMain :  " & ex.ToString)
                boolErrorDetected = True
            End Try
        End Sub

        ''' <summary>
        ''' Shuts down both directions, disconnects if the socket is still connected and disposes
        ''' it, sleeping 500 ms around the steps. It always ends with boolErrorDetected True, so the
        ''' pending receive chain stops re-arming.
        ''' </summary>
        Private Sub subDisconnect(ByRef client As System.Net.Sockets.Socket)
            Try
                Connected = False
                intNoResponseCounter = 0
                Threading.Thread.Sleep(500)
                If Not client Is Nothing Then
                    If client.Connected Then
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        Threading.Thread.Sleep(500)
                        If client.Connected Then
                            client.Disconnect(Not boolShutDown)
                        End If
                        Threading.Thread.Sleep(500)
                    End If
                    Connected = client.Connected
                    client.Dispose()
                Else
                    Connected = False
                End If
                boolErrorDetected = True
                Threading.Thread.Sleep(500)
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subDisconnect :  " & ex.ToString)
                Connected = False
                boolErrorDetected = True
            End Try
        End Sub

        ''' <summary>
        ''' Completes the connect only when the socket reports connected. On failure or shutdown it
        ''' leaves evntConnectDone unset and Connected False.
        ''' </summary>
        Private Sub subConnectCallback(ar As IAsyncResult)
            Try
                If boolErrorDetected = False And boolShutDown = False And Not ar Is Nothing Then
                    Dim client As Net.Sockets.Socket = DirectCast(ar.AsyncState, Net.Sockets.Socket)
                    If Not client Is Nothing Then
                        If client.Connected = True And boolShutDown = False Then
                            client.EndConnect(ar)
                            evntConnectDone.Set()
                        End If
                        Connected = client.Connected
                    Else
                        subDisconnect(client)
                    End If
                Else
                    Connected = False
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subConnectCallback :  " & ex.ToString)
                boolErrorDetected = True
                Connected = False
            End Try
        End Sub

        Private Sub subReceive(client As System.Net.Sockets.Socket)
            Try
                If Connected = True And boolShutDown = False And boolErrorDetected = False And Not client Is Nothing Then
                    Dim state As New typeSocketClass
                    state.workSocket = client
                    ' Requests up to 4096 bytes into the state's buffer; subReceiveCallback issues
                    ' the same request again after each chunk.
                    client.BeginReceive(state.byteReceiveBuffer, 0, 4096, 0, New AsyncCallback(AddressOf subReceiveCallback), state)
                    Connected = client.Connected
                Else
                    subDisconnect(client)
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subReceive :  " & ex.ToString)
                boolErrorDetected = True
            End Try
        End Sub

        Private Sub subReceiveCallback(ar As IAsyncResult)
            Try
                If Connected = True And boolShutDown = False And boolErrorDetected = False And Not ar Is Nothing Then
                    Dim state As typeSocketClass = CType(ar.AsyncState, typeSocketClass)
                    Dim client As Net.Sockets.Socket = state.workSocket
                    Dim bytesRead As Integer = client.EndReceive(ar)
                    ' No bytes means the RCC closed the connection; the error makes subMain
                    ' reconnect.
                    If bytesRead = 0 Then boolErrorDetected = True
                    If Connected = True And boolErrorDetected = False And bytesRead > 0 And boolShutDown = False And Not client Is Nothing Then
                        ' Because sbReceivedData is cleared after each chunk, a chunk passes only
                        ' if it is shorter than the buffer's upper bound. The inner check drops a
                        ' chunk that would take the pending text to that bound or past it.
                        If state.sbReceivedData.Length < UBound(state.byteReceiveBuffer) - bytesRead Then
                            state.sbReceivedData.Append(System.Text.ASCIIEncoding.ASCII.GetString(state.byteReceiveBuffer, 0, bytesRead))
                            SyncLock objRccReceiveLock
                                If strRccReceiveMessage.Length + bytesRead < UBound(state.byteReceiveBuffer) Then
                                    strRccReceiveMessage = strRccReceiveMessage & state.sbReceivedData.ToString
                                End If
                            End SyncLock
                            state.sbReceivedData.Clear()
                        End If
                        ' A hand-off needs more than 3 characters, a CR anywhere in the text and a
                        ' reader inside ftnGetTextRcc. The callback then blocks up to 500 ms for
                        ' the reader and clears the text afterwards, whether or not the reader
                        ' took it. Without a reader, the text keeps accumulating.
                        If strRccReceiveMessage.Length > 3 And boolWaitingForData = True Then
                            If InStr(strRccReceiveMessage, vbCr) <> 0 Then
                                evntRccClientDataPassed.Reset()
                                evntRccDataReceived.Set()
                                evntRccClientDataPassed.WaitOne(500)
                                evntRccClientDataPassed.Reset()
                                state.sbReceivedData.Clear()
                                strRccReceiveMessage = ""
                            End If
                        End If
                    End If
                    ' Pauses 15 ms before re-arming; the chain stops re-arming once Connected, the
                    ' error flag or shutdown says so.
                    Threading.Thread.Sleep(15)
                    If Connected = True And boolShutDown = False And boolErrorDetected = False And Not client Is Nothing Then
                        client.BeginReceive(state.byteReceiveBuffer, 0, 4096, 0, New AsyncCallback(AddressOf subReceiveCallback), state)
                    End If
                    Connected = client.Connected
                Else
                    ' subMain disconnects the socket once the error ends its loop.
                    boolErrorDetected = True
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subReceiveCallback :  " & ex.ToString)
                boolErrorDetected = True
            End Try
        End Sub

        Private Sub subSend(RccClientSocket As System.Net.Sockets.Socket, strMessage As String)
            Try
                ' ASCII here matches the ASCII decoding in subReceiveCallback.
                Dim byteData As Byte() = System.Text.Encoding.ASCII.GetBytes(strMessage)
                Try
                    If Connected = True And boolErrorDetected = False And boolShutDown = False And Not RccClientSocket Is Nothing Then
                        RccClientSocket.BeginSend(byteData, 0, byteData.Length, 0, AddressOf subSendCallback, RccClientSocket)
                    Else
                        subDisconnect(RccClientSocket)
                    End If
                    ' A failure in BeginSend only sets the error flag and is not logged.
                    Connected = RccClientSocket.Connected
                Catch ex As Exception
                    boolErrorDetected = True
                End Try
                ' Waiting up to 300 ms for subSendCallback paces the send loop to at most one
                ' message in flight.
                evntRccDataSent.WaitOne(300)
                evntRccDataSent.Reset()
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subSend :  " & ex.ToString)
                boolErrorDetected = True
            End Try
        End Sub

        Private Sub subSendCallback(ar As IAsyncResult)
            Try
                If Connected = True And boolErrorDetected = False And boolShutDown = False And Not ar Is Nothing Then
                    Dim handler As System.Net.Sockets.Socket = DirectCast(ar.AsyncState, System.Net.Sockets.Socket)
                    handler.EndSend(ar)
                    evntRccDataSent.Set()
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION In subSendCallback :  " & ex.ToString)
                ' Signals even on failure, so subSend does not sit out its full 300 ms wait.
                evntRccDataSent.Set()
                boolErrorDetected = True
            End Try
        End Sub

    End Class
End Module
End Namespace
