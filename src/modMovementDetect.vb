' Compares each new scan beam by beam with the scan stored on the previous call and reports
' movement when changed beams cluster together. The previous ranges and a busy flag are kept as
' module state, so calls must not overlap; an overlapping call returns False at once.
Namespace TorreRio
Module modMovementDetect
    Public boolGuardMode As Boolean = False
    Dim boolDetectMovementBusy As Boolean = False
    Dim trvScanVectorsOld(0 To 640) As typeRangeVector
    Public Function ftnDetectMovementViaScanner(ByRef intBeamNumber As Integer) As Boolean
        Dim boolMovementDetected As Boolean
        Dim intMovementCounter As Integer
        Dim intBeam As Integer
        Try
            boolMovementDetected = False
            If boolDetectMovementBusy = False Then
                boolDetectMovementBusy = True
                intMovementCounter = 0
                intBeam = 0
                ' The counter rises on each changed beam and falls, never below zero, on every
                ' other beam. Only the first beam where it exceeds 4 is reported: changed beams
                ' 100 to 104 give 1 to 5 and report beam 104.
                Do
                    ' A beam counts as changed only if its range moved by more than 10 and both
                    ' readings lie strictly between sngBotRadius and 160.
                    If Math.Abs(trvScanVectors(intBeam).sngRange - trvScanVectorsOld(intBeam).sngRange) > 10 And
                        trvScanVectors(intBeam).sngRange > sngBotRadius And trvScanVectorsOld(intBeam).sngRange > sngBotRadius And
                       trvScanVectors(intBeam).sngRange < 160 And trvScanVectorsOld(intBeam).sngRange < 160 Then
                        intMovementCounter += 1
                    Else
                        intMovementCounter = Math.Max((intMovementCounter - 1), 0)
                    End If
                    ' Every beam is stored for the next call, even after a detection, so the loop
                    ' always runs through beam 639.
                    trvScanVectorsOld(intBeam) = trvScanVectors(intBeam)
                    If intMovementCounter > 4 And boolMovementDetected = False Then
                        boolMovementDetected = True
                        intBeamNumber = intBeam
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ############################################### Movement Detected At Beam " & intBeam)
                    End If
                    intBeam += 1
                Loop Until intBeam > 639
                boolDetectMovementBusy = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In ftnDetectMovementViaScanner :  " & ex.ToString)
            boolDetectMovementBusy = False
            'Something went terribly wrong!
        End Try
        Return boolMovementDetected
    End Function
End Module
End Namespace
