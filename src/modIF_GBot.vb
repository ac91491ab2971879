Namespace TorreRio
Module modIF_GBot
    ''' <summary>
    ''' The single port used for every GBot exchange below; ftnGBot_Config changes its PortName
    ''' while probing, so it has to be closed before each change.
    ''' </summary>
    Friend WithEvents comGBot1 As New System.IO.Ports.SerialPort
    Friend WithEvents comGBot2 As New System.IO.Ports.SerialPort           'One COM port connects to two GBots
    ''' <summary>
    ''' Holds the names of threads waiting to use comGBot1. The thread whose name is at the head may
    ''' talk to the port. Each caller of ftnSendGBot_CommandTop adds one entry and later removes it
    ''' under that function.
    ''' </summary>
    Dim queueMessageThread As New Queue
#Region "GBot"
    ''' <summary>
    ''' Probes every serial port name up to twice. It skips comURG's port and, while the arm is
    ''' enabled, the arm's COM port. The first port that opens and passes ftnGBot_CheckConnection
    ''' sets boolBotConnected, and the inner checks then skip every later candidate and the second
    ''' pass.
    ''' </summary>
    Public Function ftnGBot_Config() As Boolean
        'Close GBot, find and open new connection, connect
        '  Return true if successful
        Dim i As Integer
        Try
            ' Does nothing when already connected, so repeated calls are cheap; during shutdown
            ' the only action is closing the port.
            If Not boolShutDown And Not boolBotConnected Then
                strStatusDriving = "Detecting GBot."
                ' The second pass gives each port another chance, for example a GBot that did not
                ' answer within the timeouts on pass 1.
                For i = 1 To 2                'Main loop
                    ' Lets the UI thread process pending messages, since probing many ports can
                    ' take a while.
                    Application.DoEvents()
                    If boolBotConnected = False And Not boolShutDown Then
                        For Each strPort In My.Computer.Ports.SerialPortNames
                            Dim strURGPort As String = ""
                            ' When comURG is Nothing the name stays empty and no port is excluded
                            ' for it.
                            If comURG IsNot Nothing Then strURGPort = comURG.PortName
                            If boolBotConnected = False And Not boolShutDown And
                                    strPort <> strURGPort And
                                    Not (strPort = "COM" & frmArm.intArmComPort.ToString And frmArm.boolEnableArm) Then
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnGBot_Config: Checking " & strPort)
                                If comGBot1 IsNot Nothing Then
                                    ' SerialPort refuses a PortName change while open, so the
                                    ' previous candidate is closed before reconfiguring.
                                    ftnGBot_Close()                                      'Close COM port to make sure it is not open
                                End If
                                With comGBot1
                                    .PortName = strPort
                                    ' Fixed link settings are 9600 baud, 8 data bits, no parity,
                                    ' one stop bit and no handshake; the 64 ms timeouts bound the
                                    ' blocking Write and ReadByte calls.
                                    .BaudRate = 9600
                                    .DataBits = 8
                                    .Parity = IO.Ports.Parity.None
                                    .StopBits = IO.Ports.StopBits.One
                                    .Handshake = IO.Ports.Handshake.None
                                    .WriteTimeout = 64
                                    .ReadTimeout = 64
                                End With
                                ftnGBot_SerialOpen() 'Open COM port 
                                boolBotConnected = ftnGBot_CheckConnection()                'Check for setup state               
                                If boolBotConnected = False Then
                                    If Not comGBot1 Is Nothing Then
                                        comGBot1.Close()
                                        ' A port that did not answer is closed before the next
                                        ' candidate, and its name is replaced so PortName no
                                        ' longer shows the failed port.
                                        comGBot1.PortName = "999"
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next i
                If boolBotConnected And Not boolShutDown Then
                    frmDebug.subWriteLogs(" ftnGBot_Config: Connected " & comGBot1.PortName)
                    strStatusDriving = "GBot Connected."

                Else
                    strStatusDriving = "GBot not Connected."

                End If
            ElseIf boolShutDown Then
                ftnGBot_Close()
            End If

            If boolDebugGBotIF = True Then
                frmDebug.subWriteLogs(" #####################   ftnGBot_Config: boolBotConnected = " & boolBotConnected)
            End If

            Return boolBotConnected
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGBot_Config :  " & ex.ToString)
            strStatusDriving = "ERROR: GBot not detected."
            ' On any exception the result is False and the port is closed, which also clears
            ' boolBotConnected when boolGBotSelected is set.
            ftnGBot_Config = False
            ftnGBot_Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens comGBot1 with whatever settings ftnGBot_Config placed on it and returns its open
    ''' state, so an already connected, open port reports True without being touched.
    ''' </summary>
    Public Function ftnGBot_SerialOpen() As Boolean
        'Open serial IF   
        '  Returns True if successful
        Try
            ftnGBot_SerialOpen = False
            If comGBot1 IsNot Nothing And Not boolShutDown Then
                If boolBotConnected = False Then                                        'Don't try to reopen comm if already connected 
                    If Not comGBot1.IsOpen Then
                        comGBot1.Open()
                    End If
                End If

            ElseIf boolShutDown Then
                ftnGBot_Close()
            End If
            Return comGBot1.IsOpen
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGBot_SerialOpen :  " & ex.ToString)
            ftnGBot_SerialOpen = False
            ftnGBot_Close()
        End Try
    End Function
    Public Function ftnGBot_CheckConnection() As Boolean
        'Get Address to ensure Bot is plugged in   '# Test GBot serial connection
        'address 0 always returns 4 in opposite nibble to addressed GBot
        '  Returns True if communication is successful
        Try
            If comGBot1 IsNot Nothing And Not boolShutDown Then
                If comGBot1.IsOpen Then
                    If boolDebugGBotIF Then frmDebug.subWriteLogs(" ##################### ftnGBot_CheckConnection: Confirm connection to GBot ")
                    ' Set True first because ftnSendGBot_CommandTop and ftnSendGBot_Command send
                    ' nothing while boolBotConnected is False.
                    boolBotConnected = True
                    ' Drops bytes left over from an earlier probe so the reply is read from its
                    ' start.
                    comGBot1.DiscardInBuffer()
                    Dim intBytesToSend As Integer = 4
                    Dim byteAddress As Byte = 1
                    Dim byteOpCode As Byte = &HF8
                    Dim byte3 As Byte = 0           'MSB to Send
                    Dim byte4 As Byte = 0
                    Dim byte5 As Byte = 0
                    Dim byte6 As Byte = 0
                    Dim byte7 As Byte = 0
                    Dim byte8 As Byte = 0           'LSB to Send
                    Dim intBytesToReceive As Integer = 4
                    ' Sends the first 4 bytes of the frame for address 1 and opcode &HF8, and
                    ' expects a 4-byte reply equal to &H12345678; any other value, including 0 on
                    ' a timeout, marks the port as not a GBot.
                    boolBotConnected = (ftnSendGBot_CommandTop(intBytesToSend, byteAddress, byteOpCode,
                             byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive) = &H12345678)
                    If boolBotConnected Then
                        ' The second call passes these variables in reverse order, so the frame
                        ' gets address 0 (from byte8), opcode &HF8 (from byte7) and zeros
                        ' elsewhere, with 4 bytes sent and 4 expected; the reply must again be
                        ' &H12345678.
                        intBytesToReceive = 4
                        byte8 = 0
                        byte7 = &HF8            'MSW to Send
                        byte6 = 0
                        byte5 = 0
                        byte4 = 0
                        byte3 = 0
                        byteOpCode = 0
                        byteAddress = 0
                        intBytesToSend = 4
                        'Get again to confirm that Bot address is unique (only an issue with multiple Bots
                        boolBotConnected = (ftnSendGBot_CommandTop(intBytesToReceive, byte8, byte7,
                            byte6, byte5, byte4, byte3, byteOpCode, byteAddress, intBytesToSend) = &H12345678)
                    End If
                End If
            ElseIf boolShutDown Then
                ftnGBot_Close()
            End If
            Return boolBotConnected
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGBot_CheckConnection :  " & ex.ToString)
            ftnGBot_CheckConnection = False
            ftnGBot_Close()
        End Try
    End Function
    ''' <summary>
    ''' Closes comGBot1 if open. boolBotConnected is cleared only when boolGBotSelected is True,
    ''' otherwise it keeps its last value. Returns True unless Close throws.
    ''' </summary>
    Public Function ftnGBot_Close() As Boolean
        'Close Serial comms
        Try
            If comGBot1 IsNot Nothing Then
                If comGBot1.IsOpen Then comGBot1.Close()
            End If
            If boolGBotSelected Then boolBotConnected = False
            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGBot_Close :  " & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Serializes port access: each calling thread queues its name, waits its turn, then tries
    ''' ftnSendGBot_Command at most twice. Returns 0 when not connected, shutting down or on
    ''' exception, because the function value is never set on those paths.
    ''' </summary>
    Public Function ftnSendGBot_CommandTop(ByRef intBytesToSend As Integer, ByRef byteAddress As Byte,
            ByRef byteOpCode As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte,
            ByRef byte6 As Byte, ByRef byte7 As Byte, ByRef byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
        'Wrapper routine for top level call to ftnSendGBot_Command.  This will serialize the comm IF when multiple
        '   threads need to access the GBot (eg Safety, Arm and Drive purposes)
        'byteAddress.  byteOpCode, byte3-8 and return value are in HEX format
        Try
            If comGBot1 IsNot Nothing And Not boolShutDown Then
                If boolBotConnected Then
                    SyncLock queueMessageThread
                        queueMessageThread.Enqueue(Threading.Thread.CurrentThread.Name)
                    End SyncLock
                    ' Waits at most 2500 ms, polling every 15 ms, for this thread's name to reach
                    ' the head of the queue; shutdown ends the wait at once.
                    Dim timeOut As Date = Now.AddMilliseconds(2500)
                    While Not ftnQueueHeadIs(queueMessageThread, Threading.Thread.CurrentThread.Name) And Now < timeOut And Not boolShutDown
                        System.Threading.Thread.Sleep(15)
                    End While
                    ' A timed-out wait is only logged; the command is still sent.
                    If Now > timeOut And boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  #####################    ftnSendGBot_CommandTop: ERROR   Thread Name timeOut")
                    Dim intCount As Integer = 0
                    Do
                        ' Forcing the flag True lets ftnSendGBot_Command transmit again after a
                        ' failure, and that call sets the flag from whether a reply arrived, which
                        ' is what ends this loop early. Example: the first try times out, so the
                        ' flag becomes False and intCount is 1; the second try runs and its result
                        ' is returned either way.
                        boolBotConnected = True
                        If intCount > 0 And boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnSendGBot_CommandTop: Retry ftnSendGBot_Command " & intCount)
                        ftnSendGBot_CommandTop = ftnSendGBot_Command(intBytesToSend, byteAddress, byteOpCode,
                                 byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive)
                        intCount += 1
                    Loop Until intCount = 2 Or boolBotConnected Or boolShutDown
                    ' Each thread removes its own entry once for each Enqueue above, so the queue
                    ' length is back where it was.
                    subQueueRemove(queueMessageThread, Threading.Thread.CurrentThread.Name)
                ElseIf boolShutDown Then
                    ' During shutdown with boolBotConnected False, the port is closed here and the
                    ' flag stays False.
                    If comGBot1.IsOpen Then comGBot1.Close()
                    boolBotConnected = False
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendGBot_CommandTop :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Builds the frame with ftnSerialFrame, writes its leading bytes and reads the reply through
    ''' ftnGetResponse, retrying the read once after 30 ms. Leaves boolBotConnected equal to whether
    ''' a complete, valid reply was read, and returns the decoded value or 0.
    ''' </summary>
    Public Function ftnSendGBot_Command(ByRef intBytesToSend As Integer, ByRef byteAddress As Integer,
            ByRef byteOpCode As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte,
            ByRef byte6 As Byte, ByRef byte7 As Byte, ByRef byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
        'Formats "send" and "receive" messages to GBot.  Does not include the x10 and decoding of response.
        'intBytesToSend:  Number of bytes to Send to GBot.
        'byteAddress.  byteOpCode, byte3-8 and return value are in HEX format
        Try
            If comGBot1 IsNot Nothing And Not boolShutDown Then
                If boolBotConnected Then
                    comGBot1.DiscardInBuffer()  'Ensure Serial buffer is flushed before sending
                    ' The GBot takes the ER1 board's frame.
                    Dim byteCommand As Byte() = ftnSerialFrame(byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8)
                    If boolDebugGBotIF = True Then subSendDebug(byteCommand, intBytesToSend)
                    ' Only the first intBytesToSend bytes of the frame are written, so the caller
                    ' decides how much of it goes out.
                    comGBot1.Write(byteCommand, 0, intBytesToSend)
                    Dim boolReceived As Boolean = False
                    ftnSendGBot_Command = ftnGetResponse(intBytesToReceive, boolReceived)
                    If boolReceived = False Then
                        ' ftnGetResponse discards the input buffer when it ends, so the second
                        ' read sees only bytes that arrive after the first attempt.
                        Threading.Thread.Sleep(30)
                        If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnSendGBot_Command: Retry ftnGetResponse")
                        ftnSendGBot_Command = ftnGetResponse(intBytesToReceive, boolReceived)
                    End If
                    ' ftnSendGBot_CommandTop checks this flag to decide whether to retry.
                    boolBotConnected = boolReceived
                    If boolDebugGBotIF And intBytesToReceive > 0 Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnSendGBot_CommandTop:  Received = " & Hex(ftnSendGBot_Command))
                    End If
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendGBot_Command :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Logs the first intBytesToSend bytes in hex without padding, so &amp;H05 prints as 5 and
    ''' &amp;HF8 as F8.
    ''' </summary>
    Public Sub subSendDebug(ByRef byteBuffer() As Byte, ByRef intBytesToSend As Integer)
        Try
            Dim strPrint As String = " }}}}}}}}}}====     Sent To GBot Serial IF: "
            For i As Integer = 0 To intBytesToSend - 1
                strPrint = strPrint & " " & Hex(byteBuffer(i)).ToString
            Next
            frmDebug.subWriteLogs(strPrint)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subSendDebug :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Reads two leading bytes (status and checksum, per its log messages), then intBytesToReceive
    ''' data bytes, packing each byte big-endian into the result. boolReceived is True only when the
    ''' pair passes the check and every expected byte arrives.
    ''' </summary>
    Public Function ftnGetResponse(ByRef intBytesToReceive As Integer, ByRef boolReceived As Boolean) As UInt32
        'Use ftnSendGBot_Command  Call this directly ONLY if you know that the data is coming in
        Try
            boolReceived = False
            If comGBot1 IsNot Nothing And Not boolShutDown Then
                If comGBot1.IsOpen And boolBotConnected Then
                    Dim byteReceiveCount As Byte = 0
                    ' One deadline covers both reads, so slow status bytes shorten the time left
                    ' for the data bytes.
                    Dim timeOutReceive As Date = Now.AddMilliseconds(500)
                    ' Polls BytesToRead without sleeping and reads at most one byte per pass.
                    Do
                        If comGBot1.BytesToRead > 0 Then
                            ' Shifts the value left one byte before adding the new one, so 00 then
                            ' 1F gives &H001F.
                            ftnGetResponse = (ftnGetResponse << 8) + comGBot1.ReadByte
                            byteReceiveCount += 1
                        End If
                    Loop Until Now > timeOutReceive Or byteReceiveCount = 2 Or boolShutDown
                    If Now > timeOutReceive Then                                          'Catch a timeout
                        If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  status and checksum not received")
                        ftnGetResponse = 0
                    ElseIf ftnGetResponse > &H1FF Then                                    'Ensure that Status = 0 and that Checksum = 0
                        If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "#####################  ftnGetResponse:  COM ERROR:  status / checksum = " & Hex(ftnGetResponse))
                        ftnGetResponse = 0
                    ElseIf intBytesToReceive > 0 Then
                        byteReceiveCount = 0
                        ' Cleared so the status pair does not leak into the data value.
                        ftnGetResponse = 0
                        Do
                            If comGBot1.BytesToRead > 0 Then
                                ' Bytes 12 34 56 78 build &H12345678, the value
                                ' ftnGBot_CheckConnection looks for; four bytes fill the UInt32.
                                ftnGetResponse = (ftnGetResponse << 8) + comGBot1.ReadByte
                                byteReceiveCount += 1
                            End If
                        Loop Until Now > timeOutReceive Or intBytesToReceive = byteReceiveCount Or boolShutDown
                        If byteReceiveCount <> intBytesToReceive Then
                            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  only " & byteReceiveCount & " of " & intBytesToReceive & " Bytes received")
                            ftnGetResponse = 0
                        Else
                            boolReceived = True
                        End If
                    Else
                        ' With no data bytes requested, a good status pair alone counts as
                        ' received, and the result is that pair's value.
                        boolReceived = True
                    End If
                    ' Surplus bytes are dropped so the next exchange starts from an empty buffer.
                    comGBot1.DiscardInBuffer()
                    '(If a wrong number of bytes are received, you may not be on the correct boundary)
                Else
                    If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  comGBot1 is not open or not connected")
                    ' Leaving boolBotConnected False stops later sends until
                    ' ftnGBot_CheckConnection or the retry loop in ftnSendGBot_CommandTop sets it
                    ' again.
                    boolBotConnected = False
                End If
            ElseIf boolShutDown Then
                ftnGBot_Close()
            Else
                If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  comGBot1 is nothing")
                boolBotConnected = False
            End If
        Catch ex As Exception
            ftnGetResponse = 0
            boolReceived = False
            boolBotConnected = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetResponse :  " & ex.ToString)
        End Try
    End Function
#End Region

End Module
End Namespace
