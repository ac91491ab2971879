Imports System.Threading
Imports System.Net.Sockets

Namespace TorreRio
Module modIF_ER1_AClient

    ''' <summary>
    ''' mod Notes:
    ''' This code is a client interface for ER1 robots running the NudgeIL.
    ''' 
    ''' To communicate with an ER1 and Nudge using this code and NudgeIL, first establish a connection with
    ''' the Nudge and note the IP Address and chosen port. This IP and port are entered in the TorreRio program
    ''' (Gotābot UI) right menubar setup options.
    ''' 
    ''' Just to make this a little bit easier, here is how the setup works... In the 
    ''' Visual Studios project properties (by right clicking on a project, then going to 
    ''' properties) there is a section that can be used to establish default values for
    ''' programs. These defaults are typically stored in setting.vb files. The 
    ''' specific setup section of Visual Studios project properties is written to 
    ''' App.config files when compiled.
    ''' 
    ''' After initially setting the default values for the IP address and port number,
    ''' the TorreRio program will automatically use the values in the setting.vb files
    ''' that Visual Studios uses to maintain the default values. However, once the program
    ''' is run, the program will update these default values when it closes. Thus, after running
    ''' the program once, the IP address and ports numbers that should be used by TorreRio
    ''' can be changed within the program (in the right menubar setup options) and the new
    ''' values will be used for future initial startups. These values are save in 
    ''' TorreRio.config file next to the program executable.
    ''' 
    ''' Within the program running now, the new values can be immediately applied by 
    ''' clicking on APPLY IP SETUP and APPLY PORT SETUP buttons, respectively, in the right 
    ''' menubar setup options.
    ''' 
    ''' 
    ''' Here is a list of items that indicate when an ER1 is connected and talking:
    ''' 1)  At startup, if a collision is detected, the status display should
    '''     say "Hit Reset"
    ''' 2)  If an ER1 answers a ping, then it is on the network
    ''' 3)  If an ER1 answers a login, typically says Welcome, then it is a 
    '''     walking talking robot
    '''     If you do not here a Welcome, then the only way to connect can be
    '''     to unplug and replug the robot.  If it does not respond to Welcome
    '''     the initial connect with IP address, port number and a login,
    ''' 4)  If an ER1 responds to "range", it is an ER1.
    '''     If you try "Login" before issued a range with a newly turn on
    '''     Nudge, it will tell you to issue a "Range"
    ''' 5)  If anything but range responds, then something is connecting over
    '''     the nudge port and it is NOT an ER1.
    ''' </summary>
    ''' 
    Public strER1SendMessage As String = ""
    ''' <summary>
    ''' These fields are shared between the socket thread and the callers, and access is coordinated
    ''' only through the events below.
    ''' </summary>
    Public strER1ReceiveMessage As String = ""
    Public evntER1DataWaitingToSend As New System.Threading.ManualResetEvent(False)
    Public boolER1DataWaitingToSend As Boolean = False
    Public evntER1DataSent As New System.Threading.ManualResetEvent(False)
    Public evntER1DataReceived As New System.Threading.ManualResetEvent(False)
    Public evntER1ClientDataPassed As New System.Threading.ManualResetEvent(False)
    Private intNoResponseCounter As Integer = 0

    Private boolMoveComplete As Boolean = False
    ' One exchange at a time on the connection: a command and its reply are not mixed with another thread's.
    Private objER1Exchange As New Object
    Public strMoveResponseForEvolutionIRs As String = ""

    Private boolErrorDetected As Boolean = False

    ''' <summary>
    ''' subMain loops until boolShutDown is set and does not return before that, so it blocks
    ''' whichever thread calls it.
    ''' </summary>
    Public Class classER1Client
        Public Shared evntConnectDone As New ManualResetEvent(False)
        Public Shared Connected As Boolean = False

        Public Sub subMain()

            On Error Resume Next

            While boolShutDown = False

                Connected = False
                ' Errors flagged on the old socket are cleared here so the new connection attempt
                ' can start.
                boolErrorDetected = False
                intNoResponseCounter = 0

                Dim SocketERServer As Socket
                Dim EndPoint_ERServer As New System.Net.IPEndPoint(ipRobot_IPAddress, intRobot_Port)

                SocketERServer = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                SocketERServer.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1500)
                SocketERServer.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1500)
                SocketERServer.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                ' Closing the socket does not wait for unsent data to drain.
                SocketERServer.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, True)

                Do While boolER1Selected And Connected = False And boolErrorDetected = False And boolShutDown = False
                    Thread.Sleep(100)
                    evntConnectDone.Reset()
                    SocketERServer.BeginConnect(EndPoint_ERServer, AddressOf subConnectCallback, SocketERServer)

                    ' If the connect fails, the callback never sets the event, so this waits the
                    ' full 1500 ms before the next attempt.
                    evntConnectDone.WaitOne(1500)

                    ' The receive chain is started once per connection; Connected is now true, so
                    ' the loop exits.
                    If Connected = True Then
                        subReceive(SocketERServer)
                    End If
                Loop

                intNoResponseCounter = 0

                While Connected = True And boolErrorDetected = False And boolShutDown = False And boolER1Selected
                    ' The one-second timeout lets the loop recheck the shutdown, error and
                    ' selection flags even when nothing is queued.
                    evntER1DataWaitingToSend.WaitOne(1000)
                    ' This is a manual-reset event, so without this reset WaitOne would return at
                    ' once on every pass.
                    evntER1DataWaitingToSend.Reset()
                    If boolER1DataWaitingToSend = True And boolErrorDetected = False And boolShutDown = False Then
                        boolER1DataWaitingToSend = False
                        subSend(SocketERServer, strER1SendMessage)
                        If intNoResponseCounter > 24 Then
                            boolErrorDetected = True
                        End If
                    End If
                End While

                ' Every exit from the send loop drops the socket. The outer loop then builds a
                ' fresh socket and reconnects until boolShutDown is set.
                subDisconnect(SocketERServer)
            End While


        End Sub

        Private Sub subDisconnect(ByRef client As Socket)
            Try
                Connected = False
                intNoResponseCounter = 0
                If client Is Nothing = False Then
                    If client.Connected = True Then
                        client.Shutdown(SocketShutdown.Both)
                        Thread.Sleep(500)
                        client.Disconnect(boolShutDown = False)
                        Thread.Sleep(500)
                    End If
                    client.Dispose()
                End If
                Thread.Sleep(500)
            Catch ex As Exception
                ' A failed disconnect marks an error; the next pass of subMain clears it before
                ' reconnecting.
                Connected = False
                boolErrorDetected = True
                If Not client Is Nothing Then client.Dispose()
                Thread.Sleep(500)
            End Try
        End Sub

        Private Shared Sub subConnectCallback(ByVal ar As IAsyncResult)
            'Called By:
            '  subMain

            ' Retrieve the socket from the state object.
            Dim client_Received As Socket
            Try

                If boolErrorDetected = False And boolShutDown = False Then
                    If ar Is Nothing = False Then
                        client_Received = CType(ar.AsyncState, Socket)
                        If client_Received Is Nothing = False Then
                            ' Complete the connection. A refused connect throws here, and the
                            ' error makes subMain try again on a new socket.
                            client_Received.EndConnect(ar)
                            Connected = client_Received.Connected
                            If client_Received.Connected = True And boolShutDown = False Then
                                evntConnectDone.Set()
                            End If
                            ' A socket whose connect failed takes no second attempt (Mono refuses
                            ' it), so the failure ends subMain's connect loop, which then tries
                            ' again on a new socket.
                            boolErrorDetected = Not Connected
                        End If
                    End If
                End If
            Catch
                boolErrorDetected = True
                Connected = False
            End Try
        End Sub

        Private Shared Sub subReceive(ByVal client As Socket)
            If Connected = True And boolShutDown = False Then
                If boolErrorDetected = False Then
                    If client Is Nothing = False Then
                        Try
                            ' Create the state object.
                            Dim typeSocketClass As New typeSocketClass
                            typeSocketClass.workSocket = client

                            ' Begin receiving the data from the remote device.
                            client.BeginReceive(typeSocketClass.byteReceiveBuffer, 0, 4096, SocketFlags.None, AddressOf subReceiveCallback, typeSocketClass)
                        Catch
                            boolErrorDetected = True
                        End Try
                    End If
                End If
            End If
        End Sub

        Private Shared Sub subReceiveCallback(ByVal ar As IAsyncResult)
            'Called By:
            '  subReceive

            Try
                If Connected = True And boolShutDown = False And boolErrorDetected = False And Not ar Is Nothing Then

                    ' Retrieve the state object and the client socket 
                    ' from the asynchronous state object.
                    Dim typeSocketClass As typeSocketClass
                    typeSocketClass = CType(ar.AsyncState, typeSocketClass)

                    Dim client As Socket
                    client = typeSocketClass.workSocket

                    ' Read data from the remote device.
                    Dim iTotalBytesRead As Integer
                    iTotalBytesRead = client.EndReceive(ar)
                    ' No bytes means the RCC closed the connection; the error makes subMain
                    ' reconnect.
                    If iTotalBytesRead = 0 Then boolErrorDetected = True
                    ' A complete reply (one with a carriage return) not taken by the reader is
                    ' dropped; a partial one is kept, so a reply split over two reads arrives whole.
                    If InStr(strER1ReceiveMessage, vbCr) <> 0 Then strER1ReceiveMessage = ""

                    If Connected = True And boolErrorDetected = False And iTotalBytesRead > 0 And boolShutDown = False Then
                        If Not client Is Nothing Then
                            ' A chunk is kept only while the accumulated text stays under the
                            ' buffer's upper bound. Each append adds two spaces after the chunk,
                            ' so "OK" & vbCr arrives as "OK" & vbCr & "  ".
                            If typeSocketClass.sbReceivedData.Length < UBound(typeSocketClass.byteReceiveBuffer) - iTotalBytesRead Then
                                ' There might be more data, so store the 
                                ' data received so far.
                                typeSocketClass.sbReceivedData.Append(System.Text.Encoding.ASCII.GetString(typeSocketClass.byteReceiveBuffer, 0, iTotalBytesRead) & " ")
                                typeSocketClass.sbReceivedData.Append(" ")

                                ' The text kept so far and this chunk must stay under the
                                ' buffer's upper bound.
                                If strER1ReceiveMessage.Length + iTotalBytesRead < UBound(typeSocketClass.byteReceiveBuffer) Then
                                    strER1ReceiveMessage = strER1ReceiveMessage & typeSocketClass.sbReceivedData.ToString
                                    typeSocketClass.sbReceivedData.Clear()
                                End If
                            End If

                            ' Only a reply longer than three characters that contains a carriage
                            ' return wakes the waiting reader. Shorter or unterminated text is not
                            ' signalled and is seen only by a reader whose wait times out before
                            ' the next chunk arrives.
                            If strER1ReceiveMessage.Length > 3 Then
                                If InStr(strER1ReceiveMessage, vbCr) <> 0 Then
                                    typeSocketClass.sbReceivedData.Clear()
                                    evntER1ClientDataPassed.Reset()
                                    evntER1DataReceived.Set()
                                    ' Holds the next BeginReceive for up to 500 ms until
                                    ' ftnGetER1Response signals it took the message, so the next
                                    ' chunk does not overwrite strER1ReceiveMessage first. After
                                    ' 500 ms it carries on regardless.
                                    evntER1ClientDataPassed.WaitOne(500)
                                    evntER1ClientDataPassed.Reset()
                                    typeSocketClass.sbReceivedData.Clear()
                                End If
                            End If
                        End If
                    End If

                    ' Re-arms the receive chain. Once it stops, no further replies arrive until
                    ' subMain reconnects.
                    If Connected = True And boolShutDown = False And boolErrorDetected = False Then
                        If Not client Is Nothing Then
                            ' Get the rest of the data.
                            client.BeginReceive(typeSocketClass.byteReceiveBuffer, 0, 4096, SocketFlags.None, AddressOf subReceiveCallback, typeSocketClass)
                        End If
                    End If
                Else
                    ' A callback that arrives after the connection was dropped or flagged marks an
                    ' error, which ends the send loop and forces a reconnect.
                    boolErrorDetected = True
                End If
            Catch
                boolErrorDetected = True
            End Try
        End Sub

        Private Sub subSend(ByVal ER1ClientSocket As Socket, ByVal strMessage As String)

            ' Convert the string data to byte data using ASCII encoding.
            Dim byteData As Byte()
            byteData = System.Text.Encoding.ASCII.GetBytes(strMessage)

            Try
                ' Begin sending the data to the remote device.
                If Connected = True And boolErrorDetected = False And boolShutDown = False Then
                    If ER1ClientSocket Is Nothing = False Then
                        ER1ClientSocket.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, AddressOf subSendCallback, ER1ClientSocket)
                    End If
                End If
            Catch
                boolErrorDetected = True
            End Try
            ' Waits up to 300 ms for the send callback, then resets so the next send starts from
            ' an unsignalled event.
            evntER1DataSent.WaitOne(300)
            evntER1DataSent.Reset()
        End Sub

        Private Sub subSendCallback(ByVal ar As IAsyncResult)
            'Called By:
            '  subSend

            Try

                ' Retrieve the socket from the state object.
                If Connected = True And boolErrorDetected = False And boolShutDown = False Then
                    If ar Is Nothing = False Then
                        Dim handler As Socket
                        handler = CType(ar.AsyncState, Socket)

                        ' Complete sending the data to the remote device.
                        handler.EndSend(ar)
                        evntER1DataSent.Set()
                    End If
                End If
            Catch
                evntER1DataSent.Set()
                boolErrorDetected = True
            End Try
        End Sub

    End Class

    Public Function ftnER1_Communicate(ByVal strCommand As String, _
                                       ByVal strResponse As String, _
                                       ByVal inttimeOut As Integer) As String
        Dim strDataReceived As String = ""
        Try
            If classER1Client.Connected = True And boolShutDown = False Then
                ' While not logged in, strCommand is not sent and an empty string is returned, so
                ' the caller has to repeat the command after login.
                If Not boolBotConnected Then
                    strStatusDriving = "ER1 Not Logged In "
                    frmTorreRioTop.subUpdateStatusLine()
                    ftnLogin()
                ElseIf boolShutDown = False Then
                    ' A stop command marks the current move complete so a collision-monitoring
                    ' wait ends.
                    If String.CompareOrdinal(strTypeOfMove, "stop") = 0 Then
                        boolMoveComplete = True
                    End If

                    SyncLock objER1Exchange
                        ftnSendCommandER1(strCommand)
                        If strResponse <> "" Then
                            strDataReceived = ftnWaitForExpectedResponse(strResponse, inttimeOut)
                        End If

                        ' An unexpected login prompt in the reply re-runs the whole login sequence,
                        ' except in the reply to the login command itself.
                        If Not strCommand.StartsWith("Login ") AndAlso (Not boolBotConnected Or InStr(strDataReceived, "login") <> 0) Then   'Typing something on the com port may cause a Login response
                            ftnLogin()
                        End If
                    End SyncLock

                    If boolDebugER1IF Then
                        frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}==== ")
                        frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}====     Sending to Bot:    " & strCommand)
                        frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}====     Received From Bot: " & strDataReceived)
                        frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}==== ")
                    Else
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}==== ")
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}====     Sending to Bot:    " & strCommand)
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}====     Received From Bot: " & strDataReceived)
                        frmDebug.subDebugLog(Color.Purple, " }}}}}}}}}}==== ")
                    End If
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnER1_Communicate")
        End Try

        Return (strDataReceived)
    End Function

    Public Function ftnLogin() As String
        On Error Resume Next
        Dim strResponse As String
        ' Set before the login command so the nested ftnER1_Communicate call sends it instead of
        ' calling ftnLogin again, which would recurse without end.
        boolBotConnected = True

        strResponse = ftnER1_Communicate("Login " & strPassword, "OK", 1000)
        ' Any reply containing "Login" means the password was refused; an empty or timed-out reply
        ' counts as logged in.
        boolBotConnected = Not (InStr(strResponse, "Login") <> 0)

        ' Robot settings are sent only after a successful login, so each new login restores speeds
        ' and sensor modes.
        If boolBotConnected Then
            strStatusDriving = "ER1 Logged In "
            frmTorreRioTop.subUpdateStatusLine()
            ftnER1_Communicate("sense speech off", "OK", 1000)
            ftnER1_Communicate("set collision detection off", "OK", 1000)
            ftnER1_Communicate("set obstacle avoidance off", "OK", 1000)
            ftnER1_Communicate("set linear velocity " & sngBotLinearVelocity, "OK", 1000)
            ftnER1_Communicate("set angular velocity " & sngBotAngularVelocity, "OK", 1000)
            ftnER1_Communicate("set power moving 80", "OK", 1000)
            ftnER1_Communicate("sense objects on", "OK", 1000)
            If boolEnableEvolutionIR_ER1 Then ftnER1_Communicate("ir all threshold " & intEvolution_IR_Threshold, "OK", 1000)
            If boolEnableEvolutionIR_ER1 Then ftnER1_Communicate("ir all flash 7 ", "OK", 1000)
            If boolEnableEvolutionIR_ER1 Then ftnER1_Communicate("sense ir", "OK", 1000)

            strResponse = ftnER1_Communicate("sense objects on", "OK", 1000)
        End If

        Return (strResponse)
    End Function

    Public Function ftnSendCommandER1(ByVal strCommand As String) As String
        Dim strDataReceived As String = ""

        If classER1Client.Connected And boolShutDown = False And boolSimulatedMovement = False Then
            Try
                ' Cleared before queuing so the receive callback's hand-off wait starts fresh for
                ' this command's reply.
                evntER1ClientDataPassed.Reset()
                ' This is a single slot: a second call before subMain sends it replaces the first.
                ' The send runs on the thread running subMain, not on the caller's thread.
                strER1SendMessage = strCommand & vbCrLf
                boolER1DataWaitingToSend = True
                evntER1DataWaitingToSend.Set()
            Catch
                strDataReceived = ""
            End Try
        End If

        ' Always empty; replies are read through ftnWaitForExpectedResponse.
        Return (strDataReceived)
    End Function

    Public Function ftnWaitForExpectedResponse(ByVal strTextToWaitFor As String, ByVal inttimeOut As Integer) As String
        'Calls:
        '  ftnGetER1Response

        Dim strDataReceived As String = ""
        Try
            If classER1Client.Connected = True Then
                Dim tmeFinishTime As Date
                tmeFinishTime = Now.AddMilliseconds(inttimeOut)

                ' Reads in slices of at most 150 ms so collision checks and map updates run during
                ' a move; a 1000 ms timeout gives about seven reads.
                Dim intWaitTime As Int16 = Math.Min(150, inttimeOut)
                ' Only a wait for "move done" turns on collision monitoring and the extra exit
                ' conditions.
                Dim boolCollisionMonitoringOn As Boolean = InStr(strTextToWaitFor, "move done")
                If boolCollisionMonitoringOn Then boolMoveComplete = False
                Dim intThreadPriority As Int16 = Thread.CurrentThread.Priority

                Do
                    strDataReceived = strDataReceived & ftnGetER1Response(intWaitTime)

                    If boolCollisionMonitoringOn = True And boolCollisionDetected = False Then
                        ' Priority is raised only around the collision check and restored
                        ' afterwards.
                        Thread.CurrentThread.Priority = ThreadPriority.Highest
                        boolCollisionDetected = ftnCheckForCollision()
                        Thread.CurrentThread.Priority = intThreadPriority
                        strDataReceived = strDataReceived & strGetDigital
                        If boolCollisionDetected = False Then
                            subUpdateMapDuringMove()
                        End If
                        If boolEnableEvolutionIR_ER1 = True Then
                            strMoveResponseForEvolutionIRs = strDataReceived
                        End If

                    End If
                Loop Until Now > tmeFinishTime Or InStr(strDataReceived, strTextToWaitFor) <> 0 Or boolShutDown = True Or (boolCollisionMonitoringOn = True And (boolStop = True Or boolMoveComplete = True Or boolCollisionDetected = True Or boolCollisionPredicted = True))

                If Now > tmeFinishTime Then
                    frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}  WARNING: Bot Communication Timeout while waiting for response: " & strTextToWaitFor)
                    ' Timed-out moves are tagged with "com timeout" so callers can tell them apart
                    ' from a move that reported done.
                    If boolCollisionMonitoringOn Then strDataReceived = strDataReceived & "com timeout"
                    strDataReceived = strDataReceived & ftnGetER1Response(100)    'Timeout reached, get characters available
                End If

                'if main characters are there, some may still be comming.  
                'if end of line has not been reached and no more characters
                ' are about to arrive, grab something more to get to the end
                ' of the line, just in case it is partially there.
                If strDataReceived <> "" And Not (InStr(strDataReceived, vbCr) <> 0) Then
                    ' A reply without a carriage return gets one more 10 ms read in case the line
                    ' end is still arriving.
                    strDataReceived = strDataReceived & ftnGetER1Response(10)
                End If

                If boolCollisionMonitoringOn And boolCollisionDetected = False Then
                    ' Move replies without "OK" get one more short read for late responses.
                    If InStr(strDataReceived, "OK") = 0 Then    'Moving sends back extra responses when done and they come later.
                        strDataReceived = strDataReceived & ftnGetER1Response(10)
                    End If
                End If

            Else
                strDataReceived = "com error"
                frmDebug.subWriteLogs(Color.Red, " :  WARNING - Bot not connected")
                strStatusDriving = ":  WARNING - Bot not connected"
                frmTorreRioTop.subUpdateStatusLine()
                ' Clearing this makes the next ftnER1_Communicate call log in again once
                ' connected.
                boolBotConnected = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnWaitForExpectedResponse")
        End Try

        Return (strDataReceived)
    End Function

    Public Function ftnGetER1Response(ByVal inttimeOut As Integer) As String
        Dim strDataReceived As String = ""
        Try
            ' A zero or negative timeout takes whatever is buffered without waiting.
            If inttimeOut > 0 Then
                evntER1DataReceived.WaitOne(inttimeOut)
            End If
            evntER1DataReceived.Reset()
            strDataReceived = strER1ReceiveMessage
            ' Taken before the receive callback held waiting for this hand-off is released, so
            ' the callback's next reply is not cleared here.
            strER1ReceiveMessage = ""
            evntER1ClientDataPassed.Set()
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetER1Response")
        End Try

        Return (strDataReceived)
    End Function

    Private Sub subRemoveNonPrintable(ByRef strText As String)
        Dim strChars() As Char
        strChars = strText.ToCharArray
        strText = ""
        Dim intCodeValue As Integer
        For Each charCurrentChar As Char In strChars
            intCodeValue = Convert.ToInt32(charCurrentChar)
            ' Keeps only codes 32 through 126; for example, "OK" & vbCrLf becomes "OK".
            If intCodeValue < 127 AndAlso intCodeValue > 31 Then
                'Space is okay (32 intCodeValue) and all other delectable characters
                strText = strText & charCurrentChar.ToString
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called between reads of a move while no collision is detected; it advances the pose by dead
    ''' reckoning and redraws it.
    ''' </summary>
    Public Sub subUpdateMapDuringMove()
        tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, tbpTargetPoseGlobal)
        frmTorreRioTop.subGuiUpdate()
    End Sub


End Module
End Namespace
