' Drives a serial range scanner. ftnURGInitializeTop opens the configured port, sets scan geometry
' and calibration, sends a start-up command sequence and proves the link with one test scan.
' strMessage is a buffer shared with the DataReceived handler. ftnGetURGScanVectors clears it,
' requests a scan, polls until the reply is long enough, then decodes it through ftnDecodeStr and
' ftnDecode into trvScanVectors. The port is opened only during initialization, so scans need it
' to have run first. A timeout clears boolURGConnected so that initialization retries.
Imports System.IO.Ports

Namespace TorreRio
Module modURG
    ''' <summary>
    ''' WithEvents lets the Handles clause on subURGportDataReceived attach to this port.
    ''' </summary>
    Friend WithEvents comURG As New SerialPort
    Dim strMessage As String
    Dim listData As New List(Of Integer)

    Public Function ftnURGInitializeTop() As Boolean
        Try
            ftnURGInitializeTop = False

            If boolURGConnected = False Then
                Dim colPortNames As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.Ports.SerialPortNames
                ' Nothing is attempted during shutdown, when the port name is "None", or when the
                ' name is not among the ports present.
                If boolShutDown = False And strURGComPort <> "None" Then
                    If colPortNames.Contains(strURGComPort) Then
                        If comURG.IsOpen = False Then
                            comURG.PortName = strURGComPort
                            comURG.Open()
                        End If
                        If comURG.IsOpen = False Then
                            ftnSendCommand("play phrase Beep")
                            MsgBox(" ERROR:  URG 04 not detected.")
                            boolURGConnected = False
                            Exit Function
                        End If
                        ' Set before the test scan because each range is scaled by
                        ' sngScannerCalCoefficients, which these calls compute.
                        sngScanFOV = 225.22F
                        intScanVectorsMaxRangeInches = 220
                        intScanVectorsMinRangeInches = 0
                        subCalculateScanBeamAngles()
                        subCalculateScanCalCoefficients()

                        comURG.Write("SCIP2.0" + vbLf + "RS" + vbLf + "QT" + vbLf)
                        Dim strResponse As String = comURG.ReadExisting.Trim.Replace(vbLf, ";").Replace(";;", ";")
                        Dim intTries As Integer = 0
                        ' Polls at most ten times, 50 ms apart; the loop ends after ten tries even
                        ' without the expected ending, and the test scan then decides the
                        ' connection.
                        Do While Not strResponse.EndsWith("00P") And intTries < 10
                            intTries += 1
                            comURG.Write("QT" + vbLf)
                            subWait(50)
                            strResponse = comURG.ReadExisting.Trim.Replace(vbLf, ";").Replace(";;", ";")
                        Loop
                        boolURGConnected = ftnGetURGScanVectors()
                    End If
                End If
            End If
            ftnURGInitializeTop = boolURGConnected
            If ftnURGInitializeTop Then
                ' This delay is passed to dead reckoning in the course-correction loop.
                intScannerDelay = 500
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnURGInitializeTop " & ex.ToString)
            boolURGConnected = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, so this appends to the buffer while
    ''' ftnGetURGScanVectors polls it.
    ''' </summary>
    Private Sub subURGportDataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles comURG.DataReceived
        Try

            ' Each event appends the latest chunk to strMessage, so a reply split across
            ' several reads is assembled whole.
            strMessage &= comURG.ReadExisting
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subURGportDataReceived " & ex.ToString)
        End Try
    End Sub

    Public Function ftnGetURGScanVectors() As Boolean
        ftnGetURGScanVectors = False
        Try

            If comURG.IsOpen Then
                strMessage = ""
                comURG.Write("BM" + vbLf)
                subWait(150)
                ' Cleared again after the wait so the reply to the previous command is dropped and
                ' the buffer holds only the scan reply.
                strMessage = ""
                comURG.Write("GD0044072501" + vbNewLine)
                Dim endTime As Date = Now.AddMilliseconds(1000)
                ' Waits until the reply starts with "GD" and exceeds 2133 characters, or until
                ' shutdown, or until one second passes; DoEvents keeps the message loop running
                ' meanwhile.
                While Not (strMessage.StartsWith("GD") And strMessage.Length > 2133) And boolShutDown = False And Now <= endTime
                    Application.DoEvents()
                    subWait(20)
                End While

                comURG.Write("QT" + vbLf)

                ' On timeout, clearing boolURGConnected makes the next ftnURGInitializeTop call
                ' reinitialize from scratch.
                If Now > endTime Then
                    ftnGetURGScanVectors = False
                    boolURGConnected = False
                    Exit Function
                End If
                ' The first three lines are skipped, and the last character of each remaining line
                ' is dropped before the lines are joined.
                Dim linesScan As String() = strMessage.Split(Chr(10))

                Dim datastring As String = ""
                listData.Clear()
                For i As Integer = 0 To linesScan.Length - 1
                    If (i > 2) Then
                        If linesScan(i).Length > 0 Then
                            datastring += linesScan(i).Substring(0, linesScan(i).Length - 1).ToString()
                        End If
                    End If
                Next
                ' An empty joined string makes this Substring throw, which sends the exception
                ' path to QT and returns False.
                datastring = datastring.Substring(0, datastring.Length - 1)
                listData.AddRange(ftnDecodeStr(datastring))

                ' Reverses order: element 0 takes listData(660) and element 639 takes
                ' listData(21), so fewer than 661 values throws and returns False.
                For i As Int16 = 0 To 639
                    trvScanVectors(i).sngRange = listData(660 - i)
                    trvScanVectors(i).sngRange = ftnCmToMapUnits(trvScanVectors(i).sngRange) * sngScannerCalCoefficients(i)
                Next
                ftnGetURGScanVectors = True
            End If
        Catch ex As Exception
            comURG.Write("QT" + vbLf)
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnGetURGScanVectors " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Cuts the text into three-character groups, with any tail as the last group. For a length of
    ''' 6, i = 0 takes 0..2, i = 3 takes 3..5, and i = 6 takes an empty tail, which decodes to 0.
    ''' </summary>
    Public Function ftnDecodeStr(ByVal strMessageLine As String) As List(Of Integer)
        ftnDecodeStr = New List(Of Integer)
        Try
            Dim currentLine As String = ""
            For i As Integer = 0 To strMessageLine.Length Step 3
                If i < strMessageLine.Length - 3 Then
                    currentLine = strMessageLine.Substring(i, 3) ' Take data three bytes at a time
                Else
                    currentLine = strMessageLine.Substring(i)
                End If
                ftnDecodeStr.Add(ftnDecode(currentLine)) ' Decode three bytes, put resulting distance into list
            Next i
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnDecodeStr " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Each character contributes six bits after removing the 0x30 offset. For "01A" this gives 0,
    ''' 1, 17, so (0 * 64 + 1) * 64 + 17 = 81.
    ''' </summary>
    Public Function ftnDecode(ByVal strSixBitEncode As String) As Integer
        Dim line As Integer = &H0
        Try
            For Each chr As Char In strSixBitEncode ' Go through each character
                line <<= 6 ' Shift bits left 6 times
                line = line And &HFFFFFFC0 ' Clear bottom 6 bits
                line = line Or (Asc(chr) - &H30) ' Add current character minus the 0x30 ASCII offset into the lowest 6 bits
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Red, " EXCEPTION in ftnDecode " & ex.ToString)
        End Try
        Return line
    End Function

End Module
End Namespace
