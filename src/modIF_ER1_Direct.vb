' Finds and drives an ER1 controller over one serial port shared by every method here.
' ftnER1_SerialConfig scans the port names; for each port it calls ftnER1_SerialOpen and then
' ftnER1_CheckConnection, which sends probe frames through ftnSendER1SerialCommandTop. That
' function queues callers by thread name so that only one command/reply exchange runs at a time,
' then calls ftnSendER1SerialCommand to build, write and read back a checksummed frame through
' ftnGetResponse. The flags boolBotConnected and boolShutDown gate nearly every step: shutdown
' closes the port, and a failed reply clears boolBotConnected, which blocks sends until something
' sets it again.
Namespace TorreRio
Module modIF_ER1_Direct

#Region "COM Port declarations"
    ''' <summary>
    ''' The single port object used by every method in this module; detection reconfigures it for
    ''' each candidate port, and a failed probe disposes it.
    ''' </summary>
    Dim comBot As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Names of the threads waiting for the port; ftnSendER1SerialCommandTop lets only the thread
    ''' at the head talk to it, and subLeaveQueue takes entries out.
    ''' </summary>
    Private queueMessageThread As Queue = Queue.Synchronized(New Queue)
#End Region


    Public Function ftnER1_SerialConfig() As Boolean

        Try

            If Not boolShutDown And Not boolBotConnected Then

                strStatusDriving = "Detecting ER1."

                ' Two full passes over the port names; once a port answers, the inner checks skip
                ' every remaining port, so comBot stays on the one that was found.
                For intCountLoops = 1 To 2
                    Application.DoEvents()

                    If Not boolBotConnected And Not boolShutDown Then
                        For Each strSerialPort As String In My.Computer.Ports.SerialPortNames

                            If Not boolBotConnected And Not boolShutDown Then
                                ' Skips the port in strURGComPort while boolURGConnected is set,
                                ' so the probe never writes to that port.
                                If Not (strSerialPort = strURGComPort And boolURGConnected) Then
                                    frmDebug.subWriteLogs(" ftnER1_SerialConfig: Checking " & strSerialPort)

                                    ' The port must be closed before PortName is changed, because
                                    ' SerialPort throws when PortName is set on an open port.
                                    comBot.Close()

                                    With comBot
                                        .PortName = strSerialPort
                                        .BaudRate = 250000
                                        .DataBits = 8
                                        .Parity = System.IO.Ports.Parity.None
                                        .StopBits = System.IO.Ports.StopBits.One
                                        .Handshake = System.IO.Ports.Handshake.None
                                        .WriteTimeout = 64
                                        .ReadTimeout = 64
                                    End With

                                    ftnER1_SerialOpen()
                                    ' The probe result alone decides whether the later ports are
                                    ' skipped.
                                    boolBotConnected = ftnER1_CheckConnection()
                                End If
                            End If

                        Next


                    End If

                Next

                ' The acceleration is scaled from a percentage to a range of 245: for
                ' sngBotAngularAcceleration 50, 245*50/100 = 122.5, and CInt rounds half to even,
                ' giving 122 for both wheel values.
                If boolBotConnected And Not boolShutDown Then
                    'Here is where we need to set the acceleration...
                    modIF_ER1_Direct_Top.subResetWheels(0, CInt((245 * sngBotAngularAcceleration) / 100), CInt((245 * sngBotAngularAcceleration) / 100))

                    frmDebug.subWriteLogs(" ftnER1_SerialConfig: Connected " & comBot.PortName)
                    strStatusDriving = "ER1 Connected."
                    ' strBotComPort records the detected port, or "None" when every port failed.
                    strBotComPort = comBot.PortName

                Else
                    strStatusDriving = "ER1 not Connected."
                    strBotComPort = "None"
                End If

            ElseIf boolShutDown Then
                ' On shutdown the port is closed instead of scanned, and the function reports
                ' False.
                comBot.Close()
                boolBotConnected = False
            End If

            If boolDebugER1IF Then frmDebug.subWriteLogs(" #####################   ftnER1_SerialConfig: boolBotConnected = " & boolBotConnected)
            Return boolBotConnected

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_SerialConfig " & ex.ToString)
            strStatusDriving = "ERROR: ER1 not detected."
            boolBotConnected = False
            ' After an exception the port object is disposed and False is returned.
            comBot.Dispose()
            Return False

        End Try

    End Function

    Public Function ftnER1_SerialOpen() As Boolean

        Try

            If Not boolBotConnected And Not boolShutDown Then

                If comBot IsNot Nothing Then
                    ' Opens the port only when it is closed, since Open on an already open port
                    ' throws; the result is whatever IsOpen reports afterwards.
                    If Not comBot.IsOpen Then comBot.Open()

                End If
            ElseIf boolShutDown Then
                comBot.Close()
                boolBotConnected = False
            End If

            Return comBot.IsOpen

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_SerialOpen " & ex.ToString)
            comBot.Dispose()
            Return False
        End Try

    End Function

    Public Function ftnER1_CheckConnection() As Boolean

        Try


            If comBot.IsOpen And Not boolShutDown Then

                If boolDebugER1IF Then frmDebug.subWriteLogs(" ##################### ftnER1_CheckConnection: Confirm connection to RCM ")
                ' Set before probing because ftnSendER1SerialCommandTop and
                ' ftnSendER1SerialCommand do nothing while boolBotConnected is False.
                boolBotConnected = True

                ' Drops bytes left from an earlier port or an earlier probe.
                comBot.DiscardInBuffer()

                'Attempt to request the Digital I/O bits from the RCM
                Dim intBytesToSend As Short = 4
                Dim byteAddress As Byte = 1
                Dim byteOpCode As Byte = 248
                Dim byte3 As Byte = 0
                Dim byte4 As Byte = 0
                Dim byte5 As Byte = 0
                Dim byte6 As Byte = 0
                Dim byte7 As Byte = 0
                Dim byte8 As Byte = 0
                Dim intBytesToReceive As Integer = 4

                ' Sends the first 4 frame bytes (address 1, checksum, 0, opcode 248) and asks for
                ' a 4-byte reply; only a value of exactly &H12345678 counts as a controller, so a
                ' timeout result of 0 fails.
                boolBotConnected = (ftnSendER1SerialCommandTop(intBytesToSend, byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive) = &H12345678)

                If boolBotConnected Then
                    'Attempt to RESET so we dont get confused
                    intBytesToSend = 4
                    byte8 = 0
                    byte7 = &HF8
                    byte6 = 0
                    byte5 = 0
                    byte4 = 0
                    byte3 = 0
                    byteOpCode = 0
                    byteAddress = 0
                    intBytesToReceive = 4

                    ' The arguments are passed in reverse order, so byte8 (0) fills the address
                    ' slot and byte7 (&HF8) fills the opcode slot; the 4 bytes sent are 0, 8, 0,
                    ' &HF8, because a sum of 248 gives checksum 8.
                    boolBotConnected = (ftnSendER1SerialCommandTop(intBytesToSend, byte8, byte7, byte6, byte5, byte4, byte3, byteOpCode, byteAddress, intBytesToReceive) = &H12345678)
                End If

            ElseIf boolShutDown Then
                comBot.Close()
                boolBotConnected = False

            End If

            ' A failed probe disposes the port, and detection then moves on to the next port name.
            If Not boolBotConnected Then
                comBot.Dispose()

            End If
            Return boolBotConnected

        Catch ex As Exception
            ' The function then ends without a Return, so the caller gets False.
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_CheckConnection " & ex.ToString)
            comBot.Dispose()
        End Try

    End Function

    Public Function ftnER1_SerialClose() As Boolean

        Try

            ' Always clears boolBotConnected; the function returns False only when Close throws.
            comBot.Close()
            boolBotConnected = False
            Return True

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_SerialClose " & ex.ToString)
        End Try

    End Function

    Public Function ftnSendER1SerialCommandTop(ByRef intBytesToSend As Short, _
                                 ByRef byteAddress As Byte, _
                                 ByRef byteOpCode As Byte, _
                                 ByRef byte3 As Byte, _
                                 ByRef byte4 As Byte, _
                                 ByRef byte5 As Byte, _
                                 ByRef byte6 As Byte, _
                                 ByRef byte7 As Byte, _
                                 ByRef byte8 As Byte, _
                                 ByRef intBytesToReceive As Integer) As UInteger

        Try

            If Not boolShutDown And boolBotConnected Then
                ' Each caller queues its own name, then polls every 15 ms until the head is that
                ' name (compared with Is) or 2500 ms pass; after a timeout it logs and goes ahead
                ' anyway.
                queueMessageThread.Enqueue(Threading.Thread.CurrentThread.Name)

                Dim dateTimeMaxLoadTime As Date = Now.AddMilliseconds(2500)

                'Loop until thread names match or Time Expired.
                Do While queueMessageThread.Peek IsNot Threading.Thread.CurrentThread.Name And Now < dateTimeMaxLoadTime
                    Threading.Thread.Sleep(15)
                Loop

                If Now > dateTimeMaxLoadTime Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & "  ##################### " & _
                                                                         "   ftnSendER1SerialCommandTop: ERROR   " & _
                                                                         "Thread Name timeOut")

                ' Up to two attempts. boolBotConnected is forced True before each one so that
                ' ftnSendER1SerialCommand will run, and that call sets it to whether a full reply
                ' came back, which ends the loop on success. The 30 ms sleep comes before every
                ' attempt, the first included.
                Dim intRetry As Integer = 0
                Do
                    Threading.Thread.Sleep(30)
                    boolBotConnected = True
                    If intRetry > 0 Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                                               " ##################### " & _
                                                               "   ftnSendER1SerialCommandTop: Retry ftnSendER1SerialCommand " & intRetry)
                    ftnSendER1SerialCommandTop = ftnSendER1SerialCommand(intBytesToSend, byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive)
                    intRetry += 1

                Loop Until intRetry = 2 Or boolBotConnected

                ' Must run once for every Enqueue, or every later caller waits out the full 2500
                ' ms. The caller takes out its own entry, which is not the head after a timeout.
                subLeaveQueue(Threading.Thread.CurrentThread.Name)


            ElseIf boolShutDown Then
                comBot.Close()
                boolBotConnected = False

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendER1SerialCommandTop " & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Removes the caller's first entry from the queue, wherever it stands.
    ''' </summary>
    Private Sub subLeaveQueue(ByVal strName As String)
        ' Locks SyncRoot so that no other thread can enqueue while the queue is emptied and
        ' refilled. The other entries keep their order and only the first match is dropped: with
        ' A, B, A queued, removing A leaves B, A.
        SyncLock queueMessageThread.SyncRoot
            Dim objItems() As Object = queueMessageThread.ToArray()
            queueMessageThread.Clear()
            Dim boolRemoved As Boolean = False
            For Each objItem As Object In objItems
                If Not boolRemoved And objItem Is strName Then
                    boolRemoved = True
                Else
                    queueMessageThread.Enqueue(objItem)
                End If
            Next
        End SyncLock
    End Sub

    Public Function ftnSendER1SerialCommand(ByRef intBytesToSend As Short, _
                                         ByRef byteAddress As Byte, _
                                         ByRef byteOpCode As Byte, _
                                         ByRef byte3 As Byte, _
                                         ByRef byte4 As Byte, _
                                         ByRef byte5 As Byte, _
                                         ByRef byte6 As Byte, _
                                         ByRef byte7 As Byte, _
                                         ByRef byte8 As Byte, _
                                         ByRef intBytesToReceive As Integer) As UInteger

        Try

            If boolBotConnected And Not boolShutDown Then

                ' Drops stale bytes so the reply read next belongs to this frame.
                comBot.DiscardInBuffer()

                ' Frame layout is address, checksum, a zero byte, opcode, then byte3 to byte8. The
                ' checksum is the low byte of the two's complement of the sum of the address, the
                ' opcode and byte3 to byte8, so that sum plus the checksum is a multiple of 256.
                ' Address 1 and opcode 248 with all other bytes 0 sum to 249, giving 7. The zero
                ' byte is left out of the sum.
                Dim byteBuffer() As Byte = {byteAddress, _
                                            CByte((Not (CInt(byteAddress) + byteOpCode + byte3 + byte4 + byte5 + byte6 + byte7 + byte8) + 1) And &HFF), _
                                            0, _
                                            byteOpCode, _
                                            byte3, _
                                            byte4, _
                                            byte5, _
                                            byte6, _
                                            byte7, _
                                            byte8}

                If boolDebugER1IF Then subSendDebug(byteBuffer, intBytesToSend)

                ' Only the first intBytesToSend of the 10 bytes are written; with 4, the six data
                ' bytes are not sent.
                comBot.Write(byteBuffer, 0, CShort(intBytesToSend))

                Dim boolReceived As Boolean = False
                ftnSendER1SerialCommand = ftnGetResponse(intBytesToReceive, boolReceived)

                ' The retry only reads again after 30 ms; subSendDebug writes the frame to the
                ' log, and nothing is sent to the port a second time.
                If Not boolReceived Then
                    Threading.Thread.Sleep(30)
                    frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                          " ##################### " & _
                                          "   ftnSendER1SerialCommand: Retry ftnGetResponse")
                    subSendDebug(byteBuffer, intBytesToSend)
                    ftnSendER1SerialCommand = ftnGetResponse(intBytesToReceive, boolReceived)

                End If

                ' The connection state now follows whether the reply arrived in full, so a failure
                ' blocks later sends until boolBotConnected is set True again.
                boolBotConnected = boolReceived

                If boolDebugER1IF And intBytesToReceive > 0 Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & "  ftnSendER1SerialCommandTop:  Received = " & Hex(ftnSendER1SerialCommand))

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendER1SerialCommand " & ex.ToString)
        End Try

    End Function
    Public Sub subSendDebug(ByRef byteBuffer() As Byte, _
                            ByRef intBytesToSend As Short)

        Try

            Dim strBuffer As String = " }}}}}}}}}}====     Sent To ER1 Serial IF: "
            ' Hex drops leading zeros, so the byte 7 is logged as "7", not "07".
            For intCount = 0 To intBytesToSend - 1
                strBuffer = strBuffer & " " & Hex(byteBuffer(intCount))
            Next
            frmDebug.subWriteLogs(strBuffer)

        Catch ex As Exception

            frmDebug.subWriteLogs(" EXCEPTION in subSendDebug " & ex.ToString)

        End Try

    End Sub

    Public Function ftnGetResponse(ByRef intBytesToReceive As Integer, ByRef boolReceived As Boolean) As UInteger
        Try

            boolReceived = False

            If Not comBot Is Nothing And Not boolShutDown Then

                If comBot.IsOpen And boolBotConnected Then

                    ' One 1500 ms deadline covers both the status/checksum phase and the data
                    ' phase.
                    Dim intBytesReceived As Byte = 0
                    Dim dateTimeMaxLoadTime As Date = Now.AddMilliseconds(1500)
                    ftnGetResponse = 0
                    'Wait until the status and checksum bytes are received
                    Do
                        ' Polls without sleeping; because it reads only when BytesToRead is above
                        ' 0, ReadByte never waits out ReadTimeout.
                        If comBot.BytesToRead > 0 Then
                            ' Bytes build up big-endian, so status then checksum give status*256 +
                            ' checksum.
                            ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte
                            intBytesReceived += 1
                        End If
                    Loop Until Now > dateTimeMaxLoadTime Or intBytesReceived = 2 Or boolShutDown

                    ' A timeout gives 0. A pair above &H1FF means the status byte was above 1 and
                    ' is treated as an error: status 2 with checksum 5 gives &H205. Now is read
                    ' again here, so a reply that finishes just at the deadline can still count as
                    ' a timeout.
                    If Now > dateTimeMaxLoadTime Then
                        frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                              " ##################### " & _
                                              "   ftnGetResponse: ERROR:  status and checksum not received")
                        ftnGetResponse = 0

                    ElseIf ftnGetResponse > &H1FF Then
                        frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                              "#####################  " & _
                                              "ftnGetResponse:  COM ERROR:  status / checksum = " & _
                                              Hex(ftnGetResponse))
                        ftnGetResponse = 0

                    ElseIf intBytesToReceive > 0 Then
                        ' The data bytes reuse the reset accumulator: the bytes 12, 34, 56, 78
                        ' give &H12345678, and with more than 4 bytes the earliest ones shift out
                        ' of the UInteger.
                        intBytesReceived = 0
                        ftnGetResponse = 0

                        Do
                            If comBot.BytesToRead > 0 Then
                                ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte
                                intBytesReceived += 1
                            End If
                        Loop Until Now > dateTimeMaxLoadTime Or intBytesToReceive = intBytesReceived Or boolShutDown

                        If intBytesReceived <> intBytesToReceive Then
                            frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                                  " ##################### " & _
                                                  "   ftnGetResponse: ERROR:  only " & _
                                                  intBytesReceived & _
                                                  " of " & _
                                                  intBytesToReceive & _
                                                  " Bytes received")
                            ftnGetResponse = 0

                        Else
                            boolReceived = True

                        End If

                    Else
                        ' When no data bytes are requested, success returns the status/checksum
                        ' pair itself.
                        boolReceived = True

                    End If

                    ' Leftover bytes are discarded so they cannot be read as part of the next
                    ' reply.
                    comBot.DiscardInBuffer()

                Else
                    frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                          " ##################### " & _
                                          "   ftnGetResponse: ERROR:  comBot is not open or not connected")
                    ' A closed port clears the connection flag, so later sends are skipped.
                    boolBotConnected = False

                End If

            ElseIf boolShutDown Then
                comBot.Close()
                boolBotConnected = False

            Else
                frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & _
                                      " ##################### " & _
                                      "   ftnGetResponse: ERROR:  comBot is nothing")
                boolBotConnected = False

            End If

        Catch ex As Exception

            ' Any exception resets the result, the received flag and the connection flag together.
            ftnGetResponse = 0
            boolReceived = False
            boolBotConnected = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetResponse " & ex.ToString)

        End Try


    End Function
    Public Sub subCloseComBot()
        Try


        Catch ex As Exception

            frmDebug.subWriteLogs(" EXCEPTION in subCloseComBot")
        End Try
    End Sub
End Module
End Namespace
