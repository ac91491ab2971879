Namespace TorreRio
Module modIF_ER1_Serial

#Region "Variables"

  Private comBot As IO.Ports.SerialPort = New IO.Ports.SerialPort 'intialize comABOT to prevent null exceptions

#End Region

#Region "Configuration"

  ' Expects known bot status
  ' Configures the REAP 1 serial port
  Public Function ftnER1_SerialConfig() As Boolean
    Try
      ftnER1_SerialConfig = False

      If boolDebugER1_Serial = True Then frmDebug.subWriteLogs(Color.Green, " ftnER1_SerialConfig Start ")

      ' Nothing is done when already connected, and False is returned in that case too.
      If boolBotConnected = False Then ' Skip if we are already connected

        Dim portnames As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.Ports.SerialPortNames
        ' The port must be one that the system currently lists. "None" means no port has been
        ' chosen.
        If boolShutDown = False And strBotComPort <> "None" And portnames.Contains(strBotComPort) = True Then

          If comBot Is Nothing Then comBot = New IO.Ports.SerialPort
          If comBot.IsOpen = False Then
            ' Find the current COM port and set the serial port (from dial up menu)
            ' Configure the Serial Port settings
            With comBot
              .PortName = strBotComPort
              .BaudRate = 250000
              .DataBits = 8
              .Parity = IO.Ports.Parity.None
              .StopBits = IO.Ports.StopBits.One
              .Handshake = IO.Ports.Handshake.None
            End With

            'Open the Bot's Serial Interface
            comBot.Open()
          End If

          ' If the port did not open, there is only an audible beep and the result stays False.
          If comBot.IsOpen = False Then
            ftnSendCommand("play phrase Beep")

          Else ' if Opened

            ' Attempt 4 times to see if connected to the SRS
            For intI As Integer = 1 To 4

              subWait(30)
              ' Set before sending so ftnSendER1SerialCommand does not call this function again
              ' while it is still running.
              boolBotConnected = True ' Set this to true so that ftnSendSRSCommand operates
              comBot.ReadExisting() ' flush serial buffer

              ' Tell the SRS to stop
              boolBotConnected = ftnSendER1SerialCommand(4, &H1, &HF8, &H0, &H0, &H0, &H0, &H0, &H0, 4) = &H12345678

              If boolBotConnected = True Then ' test if moving will work
                boolBotConnected = ftnSendER1SerialCommand(4, &H0, &HF8, &H0, &H0, &H0, &H0, &H0, &H0, 4) = &H12345678
              End If

              ' Up to four tries, each starting with a 30 ms wait and a flush of any pending
              ' input.
              If boolBotConnected = True Then Exit For ' If connected exit loop

            Next intI

            ' If connected
            If boolBotConnected = True Then

              ' Wheels are reset only after the controller has answered both probes.
              subResetWheels(0)
              ftnER1_SerialConfig = True
              If boolDebugER1_Serial = True Then frmDebug.subWriteLogs(Color.Green, " comBot configured ")
            End If

          End If ' If Opened

        End If '  no serial com port
      End If ' Bot Is Already connected, skip

    Catch ex As Exception
      strStatusDriving = "ERROR: Robot not detected."
      ftnSendCommand("play phrase Beep")
      ftnER1_SerialConfig = False
      boolBotConnected = False
      frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnER1_SerialConfig " + ex.ToString)
    End Try
  End Function
#End Region

#Region "Functions"
  ' Send command to Bot's Serial IF
  Public Function ftnSendER1SerialCommand(ByVal intBytesToSend As Short, ByVal byte1 As Byte, ByVal byte2 As Byte, ByVal byte3 As Byte, ByVal byte4 As Byte, ByVal byte5 As Byte, ByVal byte6 As Byte, ByVal byte7 As Byte, ByVal byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
    Dim uintResponse As UInt32 = 0 '  Assume default unless otherwise

    Try
      subWait(10) ' give code a chance to catch up

      If boolBotConnected = False Then
        strStatusDriving = "ER1 Not Connected "
        TorreRioClass.subRedraw(tbpBotPose)
        boolBotConnected = ftnER1_SerialConfig() ' try to connect to the Bot
      End If


      If boolBotConnected = True Then
        ' ************** Check for left over junk from the port ******************
        If comBot.BytesToRead > 0 Then
          Dim strLeftOver As String = ""
          While comBot.BytesToRead > 0
            strLeftOver += Hex(comBot.ReadByte)
          End While
          ' A single leftover zero byte is not logged.
          If boolDebugER1_Serial = True And strLeftOver <> "00" Then frmDebug.subWriteLogs(Color.Red, " Leftover data from previous command: " + strLeftOver)
        End If
        ' ****************** Set up buffer to send message to REAP 1 DC Motor Controller *****************
        Dim intI As Integer
        Dim ucMessage(0 To 9) As Byte 'max length array of 10 elements

        ' ************* Assign each element of the buffer array ***********************
        ucMessage(0) = byte1
        ' Two's complement of the sum of the eight data bytes, so the data bytes plus this byte
        ' total zero modulo 256. For example, &H01 + &HF8 = &HF9, which gives &H07, and &HF9 +
        ' &H07 = &H100.
        ucMessage(1) = System.Convert.ToByte((((Not (CInt(byte1) + byte2 + byte3 + byte4 + byte5 + byte6 + byte7 + byte8)) And &HFF) + 1) And &HFF)
        ucMessage(2) = &H0 '  Last checksum value
        ucMessage(3) = byte2
        ucMessage(4) = byte3
        ucMessage(5) = byte4
        ucMessage(6) = byte5
        ucMessage(7) = byte6
        ucMessage(8) = byte7
        ucMessage(9) = byte8

        If boolDebugER1_Serial = True Then
          Dim strToSend As String = " }}}}}}}}}}====     Sent To ER1 Serial IF: "
          ' intBytesToSend must be between 1 and 10, because the buffer is fixed at 10 bytes. Only
          ' that many leading bytes are logged and written.
          For intI = 0 To intBytesToSend - 1
            strToSend = strToSend + " " + Hex(ucMessage(intI))
          Next intI
          frmDebug.subWriteLogs(Color.Purple, strToSend)
        End If

        ' ************ Send The Command *****************
        ' Send commandBuffer to the COM port
        comBot.Write(ucMessage, 0, intBytesToSend)

        ' ****************** Get the response if expect a response **********************************
        If intBytesToReceive > 0 Then
          uintResponse = ftnGetResponse(intBytesToReceive)
          If boolDebugER1_Serial = True Then frmDebug.subWriteLogs(Color.Purple, " }}}}}}}}}}====       Received From ER1 Serial IF: " + Hex(uintResponse))
        End If
      End If

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnSendER1SerialCommand " + ex.ToString)
    End Try
    Return uintResponse
  End Function

  Public Function ftnGetResponse(ByRef intBytesToReceive As Integer) As UInt32
    ftnGetResponse = 0

    Try
      Dim intI As Byte = 0
      Dim strLeftOver As String
      ' Set once, so the status read and the data read share a single one-second limit.
      Dim timeTimeOutTime As DateTime = Now.AddMilliseconds(1000)

      subWait(10)
      ' First Response should be Status Byte
      Do
        If comBot.BytesToRead > 0 Then
          ' Bytes build up most significant first. For example, &H12 then &H34 gives &H1234. A
          ' UInt32 holds at most four bytes.
          ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte
          intI += 1
        End If
      Loop Until Now > timeTimeOutTime Or intI = 2 Or boolShutDown = True

      ' Status should be &H0 or &Hf0 in the lsb
      If ftnGetResponse > 255 Then
        frmDebug.subWriteLogs(Color.Red, " COM ERROR:  status / checksum = " + Hex(ftnGetResponse))
      End If

      ' Second Response(s) should be data if some expected
      intI = 0
      ftnGetResponse = 0 ' clear the checksum / status out
      Do
        If comBot.BytesToRead > 0 Then
          ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte
          intI += 1
        End If
      Loop Until Now > timeTimeOutTime Or intI = intBytesToReceive Or boolShutDown = True

      ' Check that all the data was read
      If intI <> intBytesToReceive Then
        ' On a short or timed-out read, 0 is returned, the same value as after an exception.
        frmDebug.subWriteLogs(Color.Purple, ftnElapsedTime(timeMoveCommandSent) & "  ERROR:  only " & CStr(intI) & " of " & CStr(intBytesToReceive) & " Bytes received")
        ftnGetResponse = 0 ' set to know value
      End If

      ' Flush the receive buffer / lost data is OK
      If comBot.BytesToRead > 0 Then
        subWait(10)
        strLeftOver = ""
        While comBot.BytesToRead > 0
          strLeftOver += Hex(comBot.ReadByte)
        End While
        ' As above, a single trailing zero byte is not logged.
        If boolDebugER1_Serial = True And strLeftOver <> "00" Then frmDebug.subWriteLogs(Color.Red, " Post Message Data: " + strLeftOver)
      End If

    Catch ex As Exception
      ftnGetResponse = 0 '  set to known state
      frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetResponse " + ex.ToString)
    End Try
  End Function

  ' Close Com Port to bot
  Public Sub subCloseComBot()
    Try

      ' Release the SerialPort.
      If comBot Is Nothing = False Then
        If comBot.IsOpen = True Then comBot.Close()
        comBot = Nothing 'clean-up
      End If
      ' Marks the link as down, so the next send attempts to configure the port again.
      boolBotConnected = False

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subCloseComBot")
    End Try
  End Sub

#End Region

End Module
End Namespace
