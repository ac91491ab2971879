' Keeps a TCP connection to local port intRobot_Port + 200 open on a looping thread and exchanges
' text commands over it, logging in with strPassword before the first command and again whenever a
' reply mentions "login". Callers queue a command in strLocalRccSendMessage and set
' evntLocalRccDataWaitingToSend; subMain sends it and waits up to 300 ms for the send callback.
' The receive callback appends each chunk under objLocalRccReceiveLock and, only while
' ftnGetTextLRCC is waiting and a carriage return has arrived, signals evntLocalRccDataReceived
' and waits up to 500 ms for the hand-off. An error or a zero-byte read sets boolErrorDetected,
' after which subMain closes the socket and reconnects.
Imports System.Net.Sockets
Imports System.Text

Namespace TorreRio
Module modLocalRccClient

    ''' <summary>
    ''' Holds one pending command with its line ending; queuing again before subMain sends it
    ''' replaces the earlier command.
    ''' </summary>
    Public strLocalRccSendMessage As String = ""
    ''' <summary>
    ''' Reply text built by the receive callback and emptied either by the reader or by the callback
    ''' after a hand-off.
    ''' </summary>
    Public strLocalRccReceiveMessage As String = ""

    ''' <summary>
    ''' Wakes the subMain loop; a send happens only if boolLocalRccDataWaitingToSend is also True.
    ''' </summary>
    Public evntLocalRccDataWaitingToSend As New System.Threading.ManualResetEvent(False)
    Public boolLocalRccDataWaitingToSend As Boolean = False
    Public evntLocalRccDataSent As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Releases ftnGetTextLRCC early once a complete line is buffered.
    ''' </summary>
    Public evntLocalRccDataReceived As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set by the reader after taking text; the receive callback waits up to 500 ms on it.
    ''' </summary>
    Public evntLocalRccClientDataPassed As New System.Threading.ManualResetEvent(False)

    Private intNoResponseCounter As Integer = 0
    ''' <summary>
    ''' ftnLogin sets this before sending the login, so the nested ftnLRCC_Communicate call does not
    ''' start a second login.
    ''' </summary>
    Private boolLRccLoggedIn As Boolean = False
    ''' <summary>
    ''' True only while ftnGetTextLRCC is waiting; the receive callback signals a reader only then.
    ''' </summary>
    Private boolWaitingForData As Boolean = False
    Private ReadOnly objLocalRccReceiveLock As New Object
    Private boolErrorDetected As Boolean = False

    ''' <summary>
    ''' Returns "" when local RCC is disabled or not connected; otherwise it logs in if needed,
    ''' queues the command and, for a non-empty strResponse, returns all text read until that text
    ''' appears or inttimeOut ms pass.
    ''' </summary>
    Public Function ftnLRCC_Communicate(ByVal strCommand As String, ByVal strResponse As String, ByVal inttimeOut As Integer) As String
        On Error Resume Next
        ftnLRCC_Communicate = ""
        If Not boolEnableLocalRCC Then Exit Function
        If Not (classLRCCClient.Connected And Not boolShutDown) Then Exit Function
        ' On the first call the flag is False, so the login and its four setup commands all go
        ' out, each through this function, before strCommand.
        If Not boolLRccLoggedIn Then Call ftnLogin()
        ftnSendCommandLRCC(strCommand)
        If Not strResponse = "" Then ftnLRCC_Communicate = ftnWaitForExpectedResponseLRCC(strResponse, inttimeOut)
        ' A reply mentioning "login" means the session needs a new login, so one is made straight
        ' after, except in reply to the login command itself.
        If Not strCommand.StartsWith("Login ") AndAlso (Not boolLRccLoggedIn Or InStr(ftnLRCC_Communicate, "login") <> 0) Then Call ftnLogin()
    End Function
    ''' <summary>
    ''' Waits up to 1000 ms for "OK" after the login; a reply holding "login" stops here, otherwise
    ''' four settings follow and the reply to "sense objects on" is returned.
    ''' </summary>
    Public Function ftnLogin() As String
        Dim strTemp As String
        boolLRccLoggedIn = True
        strTemp = ftnLRCC_Communicate("Login " & strPassword, "OK", 1000)
        ' The flag follows the reply text, not whether "OK" came: an empty, timed-out reply has no
        ' "login" in it and so counts as logged in.
        boolLRccLoggedIn = Not (InStr(strTemp, "login") <> 0)
        ftnLogin = strTemp
        If Not (boolLRccLoggedIn = True And Not boolShutDown) Then Exit Function
        ' Each setting goes through ftnLRCC_Communicate, so a reply mentioning "login" starts a
        ' nested login.
        ftnLRCC_Communicate("sense speech off", "OK", 1000)
        ftnLRCC_Communicate("set collision detection off", "OK", 1000)
        ftnLRCC_Communicate("set obstacle avoidance off", "OK", 1000)
        ftnLogin = ftnLRCC_Communicate("sense objects on", "OK", 1000)
    End Function
    ''' <summary>
    ''' Only queues the command and returns "" in every case; subMain does the actual write.
    ''' </summary>
    Public Function ftnSendCommandLRCC(ByVal strCommand As String) As String
        ftnSendCommandLRCC = ""
        If Not (boolEnableLocalRCC And classLRCCClient.Connected And Not boolShutDown) Then Exit Function
        Try
            strLocalRccSendMessage = strCommand & vbCrLf
            boolLocalRccDataWaitingToSend = True
            evntLocalRccDataWaitingToSend.Set()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Polls in 150 ms slices until the text appears, the timeout passes, or boolStop or
    ''' boolShutDown is set; with 500 ms and no reply that is about four polls, and "" comes back.
    ''' </summary>
    Public Function ftnWaitForExpectedResponseLRCC(ByVal strTextToWaitFor As String, ByVal inttimeOut As Integer) As String
        On Error Resume Next
        Dim dteStartTime As Date = Now
        Dim dteTimeout As Date = dteStartTime.AddMilliseconds(inttimeOut)
        ftnWaitForExpectedResponseLRCC = ""
        Do
            ftnWaitForExpectedResponseLRCC += ftnGetTextLRCC(150)
        Loop Until Now > dteTimeout Or InStr(ftnWaitForExpectedResponseLRCC, strTextToWaitFor) <> 0 Or boolStop Or boolShutDown
    End Function
    ''' <summary>
    ''' Waits up to intTimeout ms for a complete line, takes and empties the shared text under the
    ''' lock, then sets evntLocalRccClientDataPassed to release the receive callback.
    ''' </summary>
    Public Function ftnGetTextLRCC(ByVal intTimeout As Integer) As String
        On Error Resume Next
        ftnGetTextLRCC = ""
        If Not (classLRCCClient.Connected And Not boolShutDown) Then Exit Function
        ' Cleared first so only this read can release the callback's wait.
        evntLocalRccClientDataPassed.Reset()
        ' While this is False the receive callback never sets evntLocalRccDataReceived, so the
        ' wait would always run to its timeout.
        boolWaitingForData = True
        If intTimeout > 0 Then evntLocalRccDataReceived.WaitOne(intTimeout)
        System.Threading.Monitor.Enter(objLocalRccReceiveLock)
        ftnGetTextLRCC = strLocalRccReceiveMessage
        strLocalRccReceiveMessage = ""
        System.Threading.Monitor.Exit(objLocalRccReceiveLock)
        boolWaitingForData = False
        evntLocalRccDataReceived.Reset()
        evntLocalRccClientDataPassed.Set()
    End Function

    ''' <summary>
    ''' Connection state lives in shared fields and module variables, so every instance sees one
    ''' connection status.
    ''' </summary>
    Public Class classLRCCClient

        Public Shared evntConnectDone As New System.Threading.ManualResetEvent(False)
        Public Shared Connected As Boolean = False
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Returns only once boolShutDown is set; each pass makes a new socket, tries one
        ''' connection, serves queued sends until a failure, then tears it down and starts over.
        ''' </summary>
        Public Sub subMain()
            On Error Resume Next
            Do Until boolShutDown
                Connected = False
                boolErrorDetected = False
                intNoResponseCounter = 0
                Dim remoteEP As New System.Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.1"), intRobot_Port + 200)
                Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1500)
                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1500)
                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, True)


                ' With boolEnableLocalRCC False no connect is tried, and subDisconnect's pauses of
                ' about 1 s pace the retry loop.
                If boolEnableLocalRCC And Not Connected And Not boolErrorDetected And Not boolShutDown Then
                    System.Threading.Thread.Sleep(100)
                    evntConnectDone.Reset()
                    client.BeginConnect(remoteEP, AddressOf subConnectCallback, client)
                    ' If the callback never sets the event, this returns after 1500 ms with
                    ' Connected still False.
                    evntConnectDone.WaitOne(1500)
                    ' Starts the receive chain, which re-arms itself from subReceiveCallback.
                    If Connected And Not boolShutDown Then subReceive(client)
                End If

                intNoResponseCounter = 0
                Do While Connected And Not boolErrorDetected And Not boolShutDown
                    ' Waking at least once a second lets the loop see flag changes made by the
                    ' callbacks.
                    evntLocalRccDataWaitingToSend.WaitOne(1000)
                    evntLocalRccDataWaitingToSend.Reset()
                    If boolLocalRccDataWaitingToSend And Not boolErrorDetected And Not boolShutDown Then
                        boolLocalRccDataWaitingToSend = False
                        subSend(client, strLocalRccSendMessage)
                        If intNoResponseCounter > 2 Then
                            boolErrorDetected = True
                        End If
                    End If
                    ' Adds a 10 ms pause between passes of the send loop.
                    System.Threading.Thread.Sleep(10)
                Loop
                subDisconnect(client)
            Loop
        End Sub
        ''' <summary>
        ''' When the socket is connected the pauses add about 2 s; Disconnect is called only if the
        ''' socket still reports connected after Shutdown, and a failure marks an error and still
        ''' disposes it.
        ''' </summary>
        Private Sub subDisconnect(ByRef client As Socket)
            Try
                Connected = False
                intNoResponseCounter = 0
                System.Threading.Thread.Sleep(500)
                If Not client Is Nothing Then
                    If client.Connected Then
                        client.Shutdown(SocketShutdown.Both)
                        System.Threading.Thread.Sleep(500)
                        If client.Connected Then client.Disconnect(Not boolShutDown)
                        System.Threading.Thread.Sleep(500)
                    End If
                    client.Dispose()
                End If
                System.Threading.Thread.Sleep(500)
            Catch ex As Exception
                Connected = False
                boolErrorDetected = True
                If Not client Is Nothing Then client.Dispose()
            End Try
        End Sub
        ''' <summary>
        ''' Finishes the connect only when the socket already reports connected; otherwise
        ''' evntConnectDone stays unset and subMain waits out its 1500 ms.
        ''' </summary>
        Private Shared Sub subConnectCallback(ByVal ar As System.IAsyncResult)
            Try
                If boolErrorDetected Or boolShutDown Then Exit Sub
                If ar Is Nothing Then Exit Sub
                Dim client As Socket = CType(ar.AsyncState, Socket)
                If Not client Is Nothing Then
                    If client.Connected And Not boolShutDown Then
                        client.EndConnect(ar)
                        Connected = client.Connected
                        evntConnectDone.Set()
                    End If
                    Connected = client.Connected
                End If
            Catch ex As Exception
                boolErrorDetected = True
                Connected = False 'signals the main thread to close the connection.
            End Try
        End Sub
        ''' <summary>
        ''' typeSocketClass carries the socket, the byte buffer and a StringBuilder between read
        ''' completions.
        ''' </summary>
        Private Shared Sub subReceive(ByVal client As Socket)
            If Not Connected Or boolShutDown Or boolErrorDetected Or client Is Nothing Then Exit Sub
            Try
                Dim so As New typeSocketClass
                so.workSocket = client
                client.BeginReceive(so.byteReceiveBuffer, 0, 4096, 0, AddressOf subReceiveCallback, so)
            Catch ex As Exception
                boolErrorDetected = True
            End Try
        End Sub
        ''' <summary>
        ''' Each completion copies the new bytes into the shared text, hands them to a waiting
        ''' reader when a line is complete, then posts the next read with the same state, so reads
        ''' run one at a time.
        ''' </summary>
        Private Shared Sub subReceiveCallback(ByVal ar As System.IAsyncResult)
            Try
                If Not Connected Or boolShutDown Or boolErrorDetected Or ar Is Nothing Then
                    boolErrorDetected = True
                    Exit Sub
                End If
                Dim read As Integer
                Dim so As typeSocketClass = CType(ar.AsyncState, typeSocketClass)

                Dim Socket As Socket = so.workSocket
                read = Socket.EndReceive(ar)
                ' No bytes means the RCC closed the connection; the error makes subMain reconnect.
                If read = 0 Then boolErrorDetected = True

                If Connected And Not boolErrorDetected And read > 0 And Not boolShutDown And Not Socket Is Nothing Then
                    ' The builder is cleared only after a hand-off, so while no reader waits it
                    ' keeps growing, and once near the buffer's upper bound further chunks are
                    ' left out.
                    If so.sbReceivedData.Length < UBound(so.byteReceiveBuffer) - read Then
                        ' Two spaces follow each chunk, so a reply split across reads comes out
                        ' with spaces between its parts.
                        Dim strChunk As String = System.Text.Encoding.ASCII.GetString(so.byteReceiveBuffer, 0, read) & "  "
                        so.sbReceivedData.Append(strChunk)
                        SyncLock objLocalRccReceiveLock
                            If strLocalRccReceiveMessage.Length + read < UBound(so.byteReceiveBuffer) Then
                                ' Text builds up across chunks until a reader takes it.
                                strLocalRccReceiveMessage += strChunk
                            End If
                        End SyncLock

                    End If
                    ' Resetting the hand-off event before signalling keeps an old set from ending
                    ' the 500 ms wait early.
                    If strLocalRccReceiveMessage.Length > 3 And boolWaitingForData AndAlso InStr(strLocalRccReceiveMessage, vbCr) <> 0 Then
                        evntLocalRccClientDataPassed.Reset()
                        evntLocalRccDataReceived.Set()
                        evntLocalRccClientDataPassed.WaitOne(500)
                        evntLocalRccClientDataPassed.Reset()
                        so.sbReceivedData.Clear()
                        ' Text the reader did not take within the wait is dropped here, so the
                        ' next reply starts from empty.
                        strLocalRccReceiveMessage = ""
                    End If
                End If
                ' Re-arms the read with the same state while the connection is still good;
                ' otherwise the chain ends here.
                If Connected And Not boolShutDown And Not boolErrorDetected And Not Socket Is Nothing Then
                    Socket.BeginReceive(so.byteReceiveBuffer, 0, 4096, 0, AddressOf subReceiveCallback, so)
                Else
                    Exit Sub
                End If
            Catch
                boolErrorDetected = True
            End Try
        End Sub
        ''' <summary>
        ''' Starts an asynchronous send, then blocks up to 300 ms for its callback, so subMain sends
        ''' one message at a time.
        ''' </summary>
        Private Sub subSend(ByVal LocalRCCClientSocket As Socket, ByVal strMessage As String)
            Dim byteData As [Byte]() = System.Text.Encoding.ASCII.GetBytes(strMessage)
            Try
                If Connected And Not boolErrorDetected And Not boolShutDown And Not LocalRCCClientSocket Is Nothing Then
                    LocalRCCClientSocket.BeginSend(byteData, 0, byteData.Length, 0, AddressOf subSendCallback, LocalRCCClientSocket)
                End If
            Catch
                boolErrorDetected = True
            End Try
            evntLocalRccDataSent.WaitOne(300)
            evntLocalRccDataSent.Reset()
        End Sub
        ''' <summary>
        ''' Signals evntLocalRccDataSent on failure too, so subSend is released at once instead of
        ''' after 300 ms.
        ''' </summary>
        Private Sub subSendCallback(ByVal ar As System.IAsyncResult)
            Try
                If Connected And Not boolErrorDetected And Not boolShutDown And Not ar Is Nothing Then
                    Dim socket As Socket = CType(ar.AsyncState, Socket)
                    socket.EndSend(ar)
                    evntLocalRccDataSent.Set()
                End If
            Catch e As Exception
                evntLocalRccDataSent.Set()
                boolErrorDetected = True
            End Try
        End Sub

    End Class
End Module
End Namespace
