Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.IO.Ports

Namespace TorreRio
Module modIF_ER1

    Friend WithEvents comBot As New System.IO.Ports.SerialPort
    Private queueMessageThread As New Queue

    '======================================================================
    '   Function ftnER1_ComsConfig Setup coms for ER1 and Arduino
    '         If found return TRUE
    '         If not found return FALSE
    '======================================================================
    Public Function ftnER1_ComsConfig() As Boolean

        Try
            ftnER1_ComsConfig = False
            '-----------------------------------------------------------
            ' Configure communications with ER1
            '-----------------------------------------------------------
            If Not boolShutDown And Not boolBotConnected Then '----Confirm MICON board connected
                strStatusDriving = "Detecting ER1."
                ' Two passes over all ports. Once a port answers, boolBotConnected skips every
                ' remaining port and the second pass.
                For intAttempts = 1 To 2
                    ' Lets the form process pending messages between passes.
                    System.Windows.Forms.Application.DoEvents()
                    'don't check if COM port is already connected
                    If Not boolBotConnected And Not boolShutDown Then
                        'try found COM ports
                        For Each portName In My.Computer.Ports.SerialPortNames
                            Dim urgComName As String = ""
                            ' With no comURG the name stays empty and no port is skipped on its
                            ' account.
                            If comURG IsNot Nothing Then
                                urgComName = comURG.PortName
                            End If

                            'strGPS port could be in my.computer.ports.serialportnames
                            'for example for Orian is GPS is connected a GPS3 to 
                            ' check only COM ports and not same port as Magellan GPS
                            ' check only COM ports and not same port as URG09-LX
                            If Not boolBotConnected And portName <> urgComName And Not (portName = "COM" + frmArm.intArmComPort.ToString And frmArm.boolEnableArm) Then
                                ' SerialPort refuses a new PortName while open, so the previous
                                ' port is closed before reconfiguring.
                                If comBot IsNot Nothing Then                            'close any open COM port
                                    ftnER1_Close()
                                End If
                                'setup for next possible ER1 com port
                                With comBot
                                    .PortName = portName
                                    .BaudRate = 250000
                                    .DataBits = 8
                                    .Parity = Parity.None
                                    .StopBits = StopBits.One
                                    .Handshake = Handshake.None
                                    ' These timeouts apply to Write and ReadByte. ReadByte is only
                                    ' called when BytesToRead > 0, so reads seldom wait on it.
                                    .WriteTimeout = 64
                                    .ReadTimeout = 64
                                End With

                                ftnER1_SerialOpen()
                                ' ftnER1_CheckConnection sets boolBotConnected itself; this
                                ' assignment keeps the same result.
                                boolBotConnected = ftnER1_CheckConnection()
                                If Not boolBotConnected Then
                                    ' A port that did not answer is left closed so the next port,
                                    ' or frmArm, can open it.
                                    If comBot IsNot Nothing Then             'close open port to avoid problem when frmArm tries to open it later
                                        ftnER1_Close()
                                        comBot.PortName = "999"
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                If boolBotConnected Then
                    frmDebug.subWriteLogs(" ftnER1_ComsConfig: Connected " + comBot.PortName)
                    strStatusDriving = "ER1 Connected."
                Else
                    strStatusDriving = "ER1 not Connected."
                End If
            ElseIf boolShutDown Then
                ftnER1_Close()
            End If
            If boolDebugER1IF Then
                frmDebug.subWriteLogs(" #####################   ftnER1_ComsConfig: boolBotConnected = " & boolBotConnected)
            End If
            ftnER1_ComsConfig = boolBotConnected
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_ComsConfig :  " & ex.ToString)

            strStatusDriving = "ERROR: ER1 not detected."
            ftnER1_ComsConfig = False
            ftnER1_Close()
        End Try
    End Function 'ftnER1_ComsConfig

    '======================================================================
    '   Function ftnER1_SerialOpen - Open Serial Port to robot
    '                    If not open return "Unknown status"
    '======================================================================
    Public Function ftnER1_SerialOpen() As Boolean
        Try
            ftnER1_SerialOpen = False
            If comBot IsNot Nothing And Not boolShutDown Then
                If Not boolBotConnected Then                 'not checking ioboard connected
                    ' Opening is only tried before a connection is confirmed. A connected port is
                    ' never reopened here.
                    If Not comBot.IsOpen Then
                        comBot.Open()
                    End If
                End If
            ElseIf boolShutDown Then
                ftnER1_Close()
            End If
            ' If comBot is Nothing, reading IsOpen throws and the Catch returns False.
            Return comBot.IsOpen
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_SerialOpen :  " & ex.ToString)
            ftnER1_SerialOpen = False
            ftnER1_Close()
        End Try
    End Function 'ftnER1_SerialOpen

    '======================================================================
    '   Function ftnER1_CheckConnection
    '   Purpose is to verify the Serial Port is connected to RCM
    '           Return TRUE if connected
    '           Return FALSE if disconnected
    '======================================================================
    Public Function ftnER1_CheckConnection() As Boolean

        Try
            If comBot IsNot Nothing And Not boolShutDown Then
                If comBot.IsOpen Then
                    If boolDebugER1IF Then
                        frmDebug.subWriteLogs(" ##################### ftnER1_CheckConnection: Confirm connection to RCM ")
                    End If
                    ' The flag must be True first, or ftnSendER1_CommandTop sends nothing and
                    ' returns 0.
                    boolBotConnected = True
                    'Query Motor Direction
                    comBot.DiscardInBuffer()
                    ' The port counts as the robot only if the 4-byte reply equals this exact
                    ' value, first from address 1 and then from address 0.
                    boolBotConnected = (ftnSendER1_CommandTop(4, &H1, &HF8, &H0, &H0, &H0, &H0, &H0, &H0, 4) = &H12345678UL)         '--read Version number
                    If boolBotConnected Then
                        '-----------------------------------------------------------------
                        'stop all motors and reset IR Board
                        boolBotConnected = (ftnSendER1_CommandTop(4, &H0, &HF8, &H0, &H0, &H0, &H0, &H0, &H0, 4) = &H12345678UL)        '---read Version number
                    End If

                End If
            ElseIf boolShutDown Then
                ftnER1_Close()
            End If
            Return boolBotConnected
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_CheckConnection :  " & ex.ToString)
            ftnER1_CheckConnection = False
            ftnER1_Close()
        End Try
    End Function
    '======================================================================
    '   Function ftnER1_Close - Close Serial Port to robot
    '                    Return TRUE if closed, FALSE if not closed
    '======================================================================
    Public Function ftnER1_Close() As Boolean
        Try
            If comBot IsNot Nothing Then
                If comBot.IsOpen Then
                    comBot.Close()
                End If
            End If
            ' boolBotConnected is cleared only when boolER1Selected is True; otherwise the flag
            ' outlives the closed port.
            If boolER1Selected = True Then
                boolBotConnected = False
            End If
            ftnER1_Close = True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnER1_Close :  " & ex.ToString)
            ftnER1_Close = False
        End Try
    End Function 'ftnER1_Close


    '------------------------------------------------------------------------
    ' Function ftnSendER1_CommandTop
    ' Calls ftnSendER1_Command, one thread at a time, with one retry
    ' intBytesToSend = # of bytes to send to the ER1 (including status byte
    ' intBytesToReceive = # of bytes to Receive from the Microcontroller (excluding status byte)
    '
    '------------------------------------------------------------------------
    Public Function ftnSendER1_CommandTop(ByRef intBytesToSend As Integer, ByRef byteAddress As Byte, _
           ByRef byteOpCode As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte, _
           ByRef byte6 As Byte, ByRef byte7 As Byte, ByRef byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
        Dim timeOut As Date, retries As Integer
        Dim myTicket As New Object


        Try
            If comBot IsNot Nothing And Not boolShutDown Then
                ' While boolBotConnected is False no packet is sent and the return value stays 0.
                If boolBotConnected Then
                    '------------------------------------------------------------------
                    'manage waiting for many threads to get ftnSendER1_CommandTop time slice
                    SyncLock queueMessageThread
                        queueMessageThread.Enqueue(myTicket)
                    End SyncLock
                    timeOut = Now.AddMilliseconds(2500)
                    ' Each caller waits until its own entry is at the head of the queue.
                    ' After 2.5 s, or on shutdown, it goes ahead anyway.
                    Do Until ftnQueueHeadIs(queueMessageThread, myTicket) Or Now >= timeOut Or boolShutDown
                        Thread.Sleep(15)
                    Loop
                    If Now > timeOut And boolDebugER1IF Then
                        'thread timeout to ftnSendER1_CommandTop error
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & "  #####################    ftnSendER1_CommandTop: ERROR   Thread Name timeOut")
                    End If

                    '------------------------------------------------------------------
                    'this is the only function which calls ftnSendER1_Command
                    'need to retry on no response caused by lost byte
                    'this function has arguments to call ftnSendER1_Command
                    retries = 0
                    ' At most 2 sends. Worst case is 2500 ms in the queue plus 2 × (500 + 30 +
                    ' 500) ms of reads, about 4.6 s.
                    Do                                           'try until successful
                        ' The flag is set True before each attempt because ftnSendER1_Command and
                        ' ftnGetResponse do nothing unless it is True. ftnSendER1_Command then
                        ' sets it to whether a reply arrived, which decides the retry.
                        boolBotConnected = True
                        If retries > 0 And boolDebugER1IF Then            'retry once
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnSendER1_CommandTop: Retry ftnSendER1_Command " & retries)
                        End If
                        ftnSendER1_CommandTop = ftnSendER1_Command(intBytesToSend, byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive)
                        retries += 1
                        'exit if no retry need
                    Loop Until retries = 2 Or boolBotConnected Or boolShutDown
                    ' On the normal path each call adds one queue entry and removes its own
                    ' entry.
                    subQueueRemove(queueMessageThread, myTicket)
                Else
                    If boolShutDown Then
                        ftnER1_Close()
                        boolBotConnected = False
                    End If
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendER1_CommandTop :  " & ex.ToString)
        End Try
    End Function 'ftnSendER1_CommandTop

    ''' <summary>
    ''' The queues of callers waiting to send (this module's and the GBot's) are locked on the queue
    ''' itself. A caller's turn comes when its entry is at the head.
    ''' </summary>
    Friend Function ftnQueueHeadIs(ByVal queueCallers As Queue, ByVal ticket As Object) As Boolean
        SyncLock queueCallers
            Return queueCallers.Count > 0 AndAlso queueCallers.Peek() Is ticket
        End SyncLock
    End Function

    ''' <summary>Removes the caller's first entry, wherever it stands, keeping the others in order.</summary>
    Friend Sub subQueueRemove(ByVal queueCallers As Queue, ByVal ticket As Object)
        SyncLock queueCallers
            Dim boolRemoved As Boolean = False
            Dim remaining As Integer = queueCallers.Count
            For i As Integer = 1 To remaining
                Dim item As Object = queueCallers.Dequeue()
                If boolRemoved Or item IsNot ticket Then
                    queueCallers.Enqueue(item)
                Else
                    boolRemoved = True
                End If
            Next
        End SyncLock
    End Sub

    '------------------------------------------------------------------------
    ' Function ftnSendER1_Command
    ' Calls ftnGetResponse to get status and Bytes
    ' intBytesToSend = # of bytes to send to the ER1 (including status byte
    ' intBytesToReceive = # of bytes to Receive from the Microcontroller (excluding status byte)
    '
    '------------------------------------------------------------------------
    Public Function ftnSendER1_Command(ByRef intBytesToSend As Integer, ByRef byteAddress As Integer, _
           ByRef byteOpCode As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte, _
           ByRef byte6 As Byte, ByRef byte7 As Byte, ByRef byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
        Dim boolReceived As Boolean

        Try
            If comBot IsNot Nothing And Not boolShutDown Then
                If boolBotConnected Then
                    '----------------------------------------------
                    comBot.DiscardInBuffer()
                    '----------------------------------------------
                    'write to serial port
                    ' Only the first intBytesToSend bytes of the frame are written.
                    comBot.Write(ftnSerialFrame(byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8), 0, intBytesToSend)
                    '-------------------------------------------------
                    'wait for responce
                    boolReceived = False
                    ftnSendER1_Command = ftnGetResponse(intBytesToReceive, boolReceived)
                    If Not boolReceived Then
                        System.Threading.Thread.Sleep(30)                 ' wait 30ms
                        'thread Sleep may let another thread run and also call ftnSendER1_Command
                        'this is serialized in ftnSendER1_CommandTop
                        If boolDebugER1IF Then
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnSendER1_Command: Retry ftnGetResponse")
                        End If
                        ' This second read does not resend the packet. It only gives a late reply
                        ' another 500 ms.
                        ftnSendER1_Command = ftnGetResponse(intBytesToReceive, boolReceived)    ' try again
                    End If
                    ' A failed read here clears boolBotConnected, which makes
                    ' ftnSendER1_CommandTop resend once.
                    boolBotConnected = boolReceived
                    If boolDebugER1IF And intBytesToReceive > 0 Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnSendER1_CommandTop:  Received = " + Hex(ftnSendER1_Command))
                    End If
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSendER1_Command :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The frame the ER1 and GBot boards take: address, checksum, a zero byte, opcode, then byte3
    ''' to byte8. The checksum is the two's complement of the sum of address, opcode and all six
    ''' data bytes, so they add to 0 mod 256. Example: address 1, opcode &amp;HF8, rest 0: the sum
    ''' is &amp;HF9, the checksum is 7, and the first 4 bytes are 01 07 00 F8.
    ''' </summary>
    Public Function ftnSerialFrame(ByVal byteAddress As Integer, ByVal byteOpCode As Byte, ByVal byte3 As Byte, ByVal byte4 As Byte,
            ByVal byte5 As Byte, ByVal byte6 As Byte, ByVal byte7 As Byte, ByVal byte8 As Byte) As Byte()
        Return {byteAddress, Convert.ToByte((((Not (byteAddress + byteOpCode + byte3 + byte4 + byte5 + byte6 + byte7 + byte8)) And &HFFS) + 1) And &HFFS), &H0, byteOpCode,
            byte3, byte4, byte5, byte6, byte7, byte8}
    End Function

    '------------------------------------------------------------------------

    Public Sub subSendDebug(ByRef byteBuffer As Byte(), ByRef intBytesToSend As Integer)
        'Debug: display what is sent to the serial port
        Dim strWriteToLogs As String
        Dim indx As Integer

        Try
            strWriteToLogs = " }}}}}}}}}}====     Sent To ER1 Serial IF: "

            ' intBytesToSend must not exceed the buffer length, or indexing throws and only the
            ' exception is logged.
            For indx = 0 To (intBytesToSend - 1)                ' add data bytes
                strWriteToLogs = strWriteToLogs & " " & Hex(byteBuffer(indx)).ToString()
            Next

            frmDebug.subWriteLogs(strWriteToLogs)            ' write what sent to port

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subSendDebug :  " & ex.ToString)
        End Try
    End Sub


    '=======================================================================
    ' function to process return values from previous command
    ' the oBJECT MUST BE initialized previously with valid SerialPort object
    ' this should be called only by a command which initiates a response
    ' must not be called immediatly after sending a command which does not wait
    ' for a response such as pcm to stop pcm which immediate stops all updates
    ' an immediate return from this function results in no bytes being processed
    ' Status = the status byte of the response packet ,0 = good response
    ' return value = high order 2 bytes of the response
    ' a return value of 0 indicates and error if call was for 2 bytes data.
    ' 0 may or may not indicate error if the call was for 0 extra bytes of data
    ' as the a true return value of 0 would not be returned in the status byte
    ' some responses require multiple bytes. If this approach is not appopriate
    ' then place inside ftnSendER1_CommandTop a call to this owth the number of bytes
    '   required by the response. Another approach would be to create another function
    ' Returns value of response "as integer" i.e. two unsigned bytes
    ' Is called by returns from commands that return a byte of status
    ' and optionally a byte of response/data.
    ' Since I expect all data values to be less than 511 then I will
    ' error any that return greater than 511
    Public Function ftnGetResponse(ByRef intBytesToReceive As Integer, ByRef boolReceived As Boolean) As UInt32
        Dim nbrBytes As Byte
        Dim timeOut As Date

        Try
            boolReceived = False                        'initialize received flag to not received
            If comBot IsNot Nothing And Not boolShutDown Then
                If comBot.IsOpen And boolBotConnected Then
                    nbrBytes = 0
                    '--------------------------------------------
                    'wait for Status and checksum
                    timeOut = Now.AddMilliseconds(500)    '---- added 500 for ER1
                    Do
                        If comBot.BytesToRead > 0 Then
                            ' The status byte ends up in the high byte and the checksum in the low
                            ' byte.
                            ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte()         ' data & status and checksum
                            nbrBytes = nbrBytes + 1
                        End If
                    Loop Until Now > timeOut Or nbrBytes = 2 Or boolShutDown                  ' wait until two bytes (status and checksum) received
                    '==============================================================================
                    If Now > timeOut Then
                        If boolDebugER1IF Then
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  status and checksum not received")
                        End If
                        ftnGetResponse = 0                      ' response error when no status received
                    ElseIf ftnGetResponse > 511 Then            ' Return to ftnSendER1_Command for a repeat
                        If boolDebugER1IF Then
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "#####################  ftnGetResponse:  COM ERROR:  status / checksum = " + Hex(ftnGetResponse))
                        End If
                        ftnGetResponse = 0                      ' this is a coms error
                    ElseIf intBytesToReceive > 0 Then 'is this response for 2 bytes of data to follow?
                        ' The status/checksum value is dropped here, so the return holds data
                        ' bytes only.
                        nbrBytes = 0
                        'If nbrBytes = intBytesToReceive then byte4 and byte5 are valid
                        ftnGetResponse = 0              ' use as a flag so that stx & checksume not conatin data
                        '--------------------------------------------
                        'wait for the DATA
                        Do
                            If comBot.BytesToRead > 0 Then
                                ' Data bytes are shifted in first-byte-high. Example: 01 02 03 04
                                ' gives &H01020304. With more than 4 bytes the earliest ones are
                                ' shifted out of the UInt32.
                                ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte()              ' data & status
                                nbrBytes = nbrBytes + 1
                            End If
                            '==============================================================================
                        Loop Until Now > timeOut Or intBytesToReceive = nbrBytes Or boolShutDown                   ' wait until all bytes received  or timeout
                        '==============================================================================
                        If Not nbrBytes = intBytesToReceive Then 'did we receive the expectd data bytes in response
                            If boolDebugER1IF Then
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  only " & nbrBytes & " of " & intBytesToReceive & " Bytes received")
                            End If
                            ' A partial data reply returns 0 with boolReceived False, even if some
                            ' bytes arrived.
                            ftnGetResponse = 0            'only when all bytes present does the status and data not conatin 0
                        Else
                            boolReceived = True                     ' return responce including data bytes and status
                        End If
                    Else
                        ' With no data bytes requested, the return is status * 256 + checksum, at
                        ' most 511.
                        boolReceived = True
                    End If
                    ' Leftover bytes are dropped so they are not taken as the start of the next
                    ' reply.
                    comBot.DiscardInBuffer()
                Else
                    If boolDebugER1IF Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  comBot is not open or not connected")
                    End If
                    ' Clearing the flag stops further sends until a connection is confirmed again.
                    boolBotConnected = False
                End If
            ElseIf boolShutDown Then
                ftnER1_Close()
            Else 'equals nothing
                If boolDebugER1IF Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################    ftnGetResponse: ERROR:  comBot is nothing")
                End If
                boolBotConnected = False
            End If

        Catch ex As Exception
            ftnGetResponse = 0
            boolReceived = False                        'initialize received flag to not received
            boolBotConnected = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetResponse :  " & ex.ToString)
        End Try
    End Function

End Module
End Namespace
