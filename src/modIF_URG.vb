Imports System.IO.Ports

Namespace TorreRio
Module modIF_URG
	'------------------------------------------------------------------------------------------
	' Subroutines and Functions for interfacing to the URG laser scanner
	'-------------------------------------------------------------------------------------------
	'
	'   ftnURGInitializeTop - Open the USB port to the URG, connect, initialize if necessary
	'   ftnURG_Initialize - Initialize the URG Serial Port
	'   subURGDataReceived - Process data from the URG Serial Port
	'	ftnUrgXmit - Send a SCIP 2.0 Command
	'	subURGLaserOff - Turn the URG Laser Off
	'	ftnUrgClose - Close the URG Port 
	'	

	Friend WithEvents comURG As New SerialPort
	''' <summary>
	''' Accumulates raw text from the DataReceived event across reads. ftnUrgXmit clears it before
	''' each command, so it holds only the reply to the latest command.
	''' </summary>
	Dim strUrgDataReceived As String
	Private ReadOnly objUrgDataLock As New Object
	Private boolURGInitializeTopBusy As Boolean = False
	''' <summary>
	''' Serialises ftnUrgXmit callers. A caller waits at most 150 ms for it to clear and then takes
	''' it anyway.
	''' </summary>
	Private boolftnUrgXmitBusy As Boolean = False

	Public Function ftnURGInitializeTop() As Boolean
		' **************************************************************************************
		' Description:	Open the USB port to the URG, connect, initialize if necessary.  
		' Assumes:          ftnUrgXmit
		' **************************************************************************************
		Dim strMsg As String

		Try
			ftnURGInitializeTop = False
			' Re-entrancy guard. A call made while another is in progress, or during shutdown,
			' returns False without touching the port.
			If boolURGInitializeTopBusy = False And boolShutDown = False Then
				boolURGInitializeTopBusy = True
				If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnURGInitializeTop: START ")

				' Try initializing in old mode
				If boolURGConnected Then ftnURG_Initialize()

				' Auto detect the URG / ER1 Com Ports
				If Not boolURGConnected Then
					boolUrgLaserOn = False
					If boolBotConnected And modIF_ER1.comBot IsNot Nothing Then
						Dim strBotPort As String
						strBotPort = comBot.PortName()
					End If
					' Every candidate port is scanned twice, and the URG port is closed before
					' each pass.
					For intTry As Integer = 1 To 2
						subDoEventsIfMainThread()

						' Close the URG serial port
						ftnUrgClose()

						' Try each serial port
						For Each strSerialPort As String In My.Computer.Ports.SerialPortNames
							' Skips the robot base port, the arm port when the arm is enabled, and
							' any name without COM or USB. It also stops probing once a port has
							' connected.
							If boolURGConnected = False And boolShutDown = False And
								  Not (boolBotConnected And strSerialPort = comBot.PortName) And
								  Not (strSerialPort = "COM" & frmArm.intArmComPort.ToString And frmArm.boolEnableArm) And
								   comURG.IsOpen = False And
								   (InStr(strSerialPort, "COM") <> 0 Or InStr(strSerialPort, "USB") <> 0) Then
								' Initialize this com port
								comURG.PortName = strSerialPort
								' A port that fails costs up to 4 SCIP2.0 attempts of 550 ms each,
								' plus 250 ms, plus a 5 s pause after closing. That is about 7.5 s
								' per port per pass.
								boolURGConnected = ftnURG_Initialize()
							End If
						Next
					Next

					If boolURGConnected Then
						' We connected!
						frmDebug.subWriteLogs(" ftnURGInitializeTop: Connected " & comURG.PortName)
						strStatusDriving = "URG Connected."

						' Set default values in case the scan package was not recognized
						sngScanFOV = 225.22F
						' The derived tables below are recomputed from these values, so the values
						' must be set first.
						intScanVectorsMaxRangeInches = 220
						intScanVectorsMinRangeInches = 0
						subRecalculateVariables()
						subCalculateScanBeamAngles()
						subCalculateScanCalCoefficients()
					Else
						' Make sure the URG port is disconnected
						If comURG IsNot Nothing Then
							If comURG.IsOpen Then comURG.Close()
							comURG.PortName = "999"		' Invalid port name used only to keep object alive.
						End If
					End If

				ElseIf boolShutDown Then
					' Stop the URG on shutdown
					ftnUrgClose()
				Else
					' Test if URG is already running
					strMsg = "BM"
					strMsg = ftnUrgXmit(strMsg, 8, 1000)
					boolURGConnected = (strMsg <> "" And strMsg <> "ERROR")
				End If

				ftnURGInitializeTop = boolURGConnected
				If boolDebugURG And Not boolURGConnected Then frmDebug.subWriteLogs(" ftnURGInitializeTop:  not connected.   ")
				' Cleared here on the normal path and in the Catch, so a failure does not leave
				' later calls locked out.
				boolURGInitializeTopBusy = False
			End If

		Catch ex As Exception
			frmDebug.subWriteLogs(" EXCEPTION in ftnURGInitializeTop :  " & ex.ToString)
			ftnURGInitializeTop = False
			boolURGInitializeTopBusy = False
			ftnUrgClose()
		End Try
	End Function
	Public Function ftnURG_Initialize() As Boolean
		' **************************************************************************************
		' Description:	Open the serial port to the URG, connect, initialize if necessary.  
		' Assumes:          comURG
		' Returns:        True or False [boolConnected] - connected to the URG
		' **************************************************************************************
		Dim strMsg As String

		Try
			ftnURG_Initialize = False
			If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Initialize :  START ")

			If Not comURG Is Nothing And boolShutDown = False Then
				' Open the serial port to the URG
				If comURG.IsOpen = False Then comURG.Open()
				If comURG.IsOpen Then
					' Initialize URG if it is not going or the Laser is not on or if we had to reset the Beams to Max to recover
					If Not boolURGConnected Or Not boolUrgLaserOn Or boolBeamsSetToMax Then
						Dim boolSuccess As Boolean = False

						' Flush buffer
						boolUrgLaserOn = False
						boolBeamsSetToMax = False

						' Set SCIP 2.0 Protocol
						Dim intTryCount As Integer = 0
						' The count is incremented before each send and tested for <= 3, so each
						' command is tried up to 4 times.
						While boolSuccess = False And intTryCount <= 3
							intTryCount += 1
							strMsg = "SCIP2.0"
							' Any reply other than "ERROR" counts as success. The reply must echo
							' the command and reach the given length before the timeout.
							Dim strReply As String = ftnUrgXmit(strMsg, 13, 500)
							boolSuccess = (strReply <> "ERROR" And strReply <> "")
							subWait_ms(50)
						End While

						' Reset the URG
						If boolSuccess Then
							boolSuccess = False
							intTryCount = 0
							While boolSuccess = False And intTryCount <= 3
								intTryCount += 1
								strMsg = "RS"
								Dim strReply As String = ftnUrgXmit(strMsg, 8, 500)
								boolSuccess = (strReply <> "ERROR" And strReply <> "")
								subWait_ms(50)
							End While
						End If

						' Turn the laser on
						If boolSuccess Then
							boolSuccess = False
							intTryCount = 0
							While boolSuccess = False And intTryCount <= 3
								intTryCount += 1
								strMsg = "BM"
								Dim strReply As String = ftnUrgXmit(strMsg, 8, 500)
								boolSuccess = (strReply <> "ERROR" And strReply <> "")
								subWait_ms(50)
							End While
						End If

						If boolDebugURG Then
							If boolSuccess Then
								frmDebug.subWriteLogs(" ftnURGInitializeTop:  Protocol, reset, Laser on complete.   ")
							Else
								frmDebug.subWriteLogs(" ftnURGInitializeTop:  Protocol, reset, Laser on failed.   ")
							End If
						End If

						subWait_ms(250)

						' Update globals
						boolURGConnected = boolSuccess
						' The laser flag follows the connection result, so a failed sequence
						' leaves both flags False.
						boolUrgLaserOn = boolURGConnected

						' Handle failure to initialize
						If Not boolSuccess And comURG.IsOpen Then
							comURG.Close()
							' Closes a port that did not answer and pauses before the caller
							' probes the next port.
							subWait_ms(5000)
						End If
					Else
						If boolDebugURG Then frmDebug.subWriteLogs(" ftnURG_Initialize:  already connected and laser on.   ")
					End If
				Else
					boolURGConnected = False
					If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Initialize :  comURG Is not open ")
				End If

			ElseIf boolShutDown Then
				ftnUrgClose()
			ElseIf comURG Is Nothing Then
				boolURGConnected = False
				If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Initialize :  comURG Is Nothing ")
			Else
				If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Initialize :  how did we get here? ")
				boolURGConnected = False
			End If

			If boolDebugURG And Not boolURGConnected Then frmDebug.subWriteLogs(" ftnURG_Initialize:  WARNING - URG not connected.   ")
			ftnURG_Initialize = boolURGConnected

		Catch ex As Exception
			frmDebug.subWriteLogs(" EXCEPTION in ftnURG_Initialize :  " & ex.ToString)
			ftnUrgClose()
		End Try
	End Function

	''' <summary>
	''' Runs on the serial port's event thread, concurrently with ftnUrgXmit polling the same
	''' string.
	''' </summary>
	Private Sub subURGDataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles comURG.DataReceived
		' **************************************************************************************
		' Description:   Process data from the URG USB port.   
		' Modifies:         strUrgDataReceived
		' **************************************************************************************

		Try
			SyncLock objUrgDataLock
				strUrgDataReceived &= comURG.ReadExisting()
			End SyncLock
			If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subURGDataReceived:  strUrgDataReceived =  " & strUrgDataReceived)

		Catch ex As Exception
			frmDebug.subWriteLogs(" EXCEPTION in subURGDataReceived :  " & ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' The reply counts as complete only when it starts with the echoed command and has at least
	''' intLength characters. A shorter reply is reported as "ERROR" even if text arrived.
	''' </summary>
	Public Function ftnUrgXmit(ByRef strCommand As String, ByVal intLength As Integer, ByVal intTimeOut_ms As Integer) As String
		' **************************************************************************************
		' Description:   Send a SCIP 2.0 formatted message to the URG.  Wait for the expected response.
		' Reference:		http://www.hokuyo-aut.jp/02sensor/07scanner/urgScanning.html
		'					http://web.hokuyo-aut.jp/single/file.php?cat=document&lang=1&mid=17&sort=&direction=DOWN&oid=185
		'					http://www.hokuyo-aut.jp/02sensor/07scanner/download/data/UBG-04_specification_reference.pdf
		' Assumes:          comURG is open
		' Parameters:	strCommand - The command to send, the reply is assumed to start with it
		'					intTimeout_ms - time to wait for the reply
		'					intlength - number of characters in normal response.  Must be correct
		' Returns:
		'							""					on exception
		'							"ERROR"			on timeout
		'							{varies}          on success
		' Modifies: strUrgDataReceived
		' **************************************************************************************

		Dim datTimeOut As DateTime

		Try
			ftnUrgXmit = ""
			' Test that robot is connected
			If boolShutDown = False And comURG.IsOpen Then
				If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnUrgXmit:  " & strCommand)

				' Wait up to 150ms for flag to be cleared
				datTimeOut = Now.AddMilliseconds(150)
				' After 150 ms the previous caller is not waited for any longer, so two commands
				' can then overlap on the port.
				While Now < datTimeOut And boolftnUrgXmitBusy And boolShutDown = False
					subWait_ms(10)
				End While
				If Now >= datTimeOut Then
					frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnUrgXmit:  boolftnUrgXmitBusy timeOut")
				End If
				boolftnUrgXmitBusy = True
				ftnUrgXmit = ""
				' Send command
				SyncLock objUrgDataLock
					strUrgDataReceived = ""
				End SyncLock
				comURG.Write(strCommand & vbCrLf)
				' The reply deadline starts after the write, so intTimeOut_ms does not include the
				' wait for the busy flag.
				datTimeOut = Now.AddMilliseconds(intTimeOut_ms)
				' Wait for Reply
				While Not ((strUrgDataReceived.StartsWith(strCommand) And strUrgDataReceived.Length >= intLength) Or
						 boolShutDown Or Now > datTimeOut)
					System.Threading.Thread.Sleep(10)
				End While

				' Check for timeout / error
				If Now > datTimeOut Or strUrgDataReceived.Length < intLength Then
					If Now > datTimeOut And Not boolDocked Then frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - timeOut  /  boolURGConnected = " & boolURGConnected) ' We do expect timeouts while docking
					If boolDebugURG Then
						If strUrgDataReceived.Length < intLength Then frmDebug.subWriteLogs(" ftnUrgXmit: ERROR -  strUrgDataReceived.Length = " & strUrgDataReceived.Length)
						frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - strCommand  = " & strCommand)
						frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - strUrgDataReceived  = " & strUrgDataReceived)
						frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - intLength  = " & intLength)
						frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - boolUrgLaserOn  = " & boolUrgLaserOn)
					End If
					ftnUrgXmit = "ERROR"
				Else
					' Success
					ftnUrgXmit = strUrgDataReceived
				End If

			Else
				' Robot is not connected
				If boolDebugURG Then frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - comURG.IsOpen  = " & comURG.IsOpen.ToString)
				' Sending while the port is closed marks the URG disconnected through ftnUrgClose.
				ftnUrgClose()
				ftnUrgXmit = "ERROR"
			End If

			If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnUrgXmit: END  ")
			' Released on both normal paths, including the port-not-open path.
			boolftnUrgXmitBusy = False

		Catch ex As Exception
			boolftnUrgXmitBusy = False
			frmDebug.subWriteLogs(" EXCEPTION in ftnUrgXmit :  " & ex.ToString)
			ftnUrgXmit = ""
		End Try
	End Function

	Public Sub subUrgLaserOff()
		' **************************************************************************************
		' Description:   Turn URG Laser Power Off.   
		' Assumes:          comURG
		' Reference:		http://www.hokuyo-aut.jp/02sensor/07scanner/download/data/URG-04LX_customer_v1_18.pdf
		' **************************************************************************************

		Try
			If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subUrgLaserOff:  Start")
			If comURG IsNot Nothing Then
				If boolURGConnected And comURG.IsOpen Then
					' Send end of scan command
					comURG.Write("QT" & vbLf)	' Case is important
					boolUrgLaserOn = False
				Else
					boolURGConnected = False
				End If
			End If

		Catch ex As Exception
			frmDebug.subWriteLogs(" EXCEPTION in subUrgLaserOff " & ex.ToString)
		End Try
	End Sub
	Public Function ftnUrgClose() As Boolean
		' Description: Turn off the URG Laser and close the serial port if open
		' Returns: True if port was closed
		' Modifies: boolURGConnected
		' Assumes: comURG, subUrgLaserOff

		Try
			ftnUrgClose = False
			If boolDebugURG Then frmDebug.subWriteLogs(" ftnUrgClose : START ")
			' The URG is marked disconnected even when the port was already closed, so a later
			' ftnURGInitializeTop scans the ports again.
			boolURGConnected = False
			If comURG IsNot Nothing Then
				If comURG.IsOpen Then
					subUrgLaserOff()
					comURG.Close()
					subWait_ms(25)
					ftnUrgClose = True
				End If
			End If

		Catch ex As Exception
			frmDebug.subWriteLogs(" EXCEPTION in ftnUrgClose :  " & ex.ToString)
			ftnUrgClose = False
		End Try
	End Function

End Module
End Namespace
