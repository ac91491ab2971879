' Runs the robot's range scanning. A Kinect depth camera loop and a URG laser loop each fill the
' shared 640-beam trvScanVectors ranges and multiply each range by its beam's calibration factor.
' Each then sets evntVectorsAreFresh and raises evntVectorsReceived, whose three handlers run
' course correction, collision prediction and guard-mode movement detection. The Kinect loop reads
' frames only while no URG is connected, and the URG loop ends once a Kinect is connected. Beam
' angles must be computed before calibration factors, which read them. A failed URG scan, or an
' exception in either loop, fills every beam with maximum range and sets boolBeamsSetToMax.
Namespace TorreRio
Module modScanVectors

    Class classGetScanVectors
        Public Shared Event evntVectorsReceived()

        ''' <summary>
        ''' Holds the last time a movement was announced, or the last scan seen while the robot was
        ''' moving. It keeps spoken alerts at least 10 seconds apart.
        ''' </summary>
        Public Shared timeOfDetection As Date = Now
        ''' <summary>
        ''' Set for the length of one movement check, so a scan event that arrives while a check is
        ''' running is ignored instead of starting a second check.
        ''' </summary>
        Shared boolMovementDetectBusy As Boolean = False

        ''' <summary>
        ''' Thread loop for the Kinect. It runs until shutdown or until the Hero is selected, and
        ''' retries initialisation on every pass where the Kinect is not connected.
        ''' </summary>
        Public Shared Sub subGetKinectScanVectors()

            Try
                ' 307200 elements is one full 640 by 480 depth frame.
                Dim intDistanceData(307199) As Microsoft.Kinect.DepthImagePixel

                Dim intDistanceData2(307199) As Microsoft.Kinect.DepthImagePixel
                Threading.Thread.CurrentThread.Name = "GetKinectScanVectors"

                Do Until boolShutDown Or boolHeroSelected

                    ' Priority is raised again on every pass because the waiting branch below
                    ' lowers it.
                    Threading.Thread.CurrentThread.Priority() = System.Threading.ThreadPriority.AboveNormal

                    If Not boolKinectConnected Then boolKinectConnected = ftnKinectInitializeTop()

                    If boolKinectConnected = True And Not boolShutDown And Not boolURGConnected Then
                        If boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetKinectScanVectors:  START")
                        ' Waits up to 100 ms for a frame. On a timeout the frame is Nothing, the
                        ' pass changes nothing and the loop tries again.
                        Using DepthFrame As Microsoft.Kinect.DepthImageFrame = K_Sensor.DepthStream.OpenNextFrame(100)
                            If Not DepthFrame Is Nothing Then

                                If boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetKinectScanVectors:  CopyDepthImagePixelDataTo")

                                DepthFrame.CopyDepthImagePixelDataTo(intDistanceData)

                                ' With a step above 1, the beams that are skipped keep whatever
                                ' range they held before.
                                Dim intBeamStepLocal As Integer = intBeamStep

                                ' for slam we need 640 data points
                                If boolSlam Then intBeamStepLocal = 1

                                For intDegr = 0 To 639 Step intBeamStepLocal

                                    ' Beams are read right to left along row 320. For example,
                                    ' beam 0 reads column 639 of that row.
                                    trvScanVectors(intDegr).sngRange = intDistanceData(640 * 320 + 639 - 1 * intDegr).Depth
                                    trvScanVectors(intDegr).sngRange = trvScanVectors(intDegr).sngRange * sngScannerCalCoefficients(intDegr)
                                    ' An out-of-range reading becomes 0 rather than being clipped.
                                    ' For example, with a maximum of 200, a calibrated 250 is
                                    ' stored as 0.
                                    If trvScanVectors(intDegr).sngRange > intScanVectorsMaxRangeInches Then trvScanVectors(intDegr).sngRange = 0

                                Next
                                boolBeamsSetToMax = False

                                ' The fresh flag is set before the handlers run, so a thread
                                ' waiting on it can wake while course correction and collision
                                ' checks are still using the same ranges.
                                evntVectorsAreFresh.Set()
                                RaiseEvent evntVectorsReceived()
                            End If
                        End Using
                    Else
                        If Not boolShutDown Then
                            If boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetKinectScanVectors: Kinect not connected  or shutdown  or URG connected")
                            Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.BelowNormal
                            Threading.Thread.Sleep(100)
                            ' loop for a minute or a signal to do something, like start->right mouse click->classScanner scanner - show settings 
                            Dim tmeWaitUntil As Date = Now.AddSeconds(60)
                            ' This waits up to 60 seconds before trying to initialise again, but
                            ' stops early if guard mode, continuous scanning or localization needs
                            ' scans, or once the Kinect is connected elsewhere (the start, Configure).
                            Do Until Now >= tmeWaitUntil Or boolShutDown Or boolGuardMode Or classScanner.ftnContinuousChecked() _
                                Or boolLocalizationInProgress Or boolKinectConnected
                                Threading.Thread.Sleep(100)
                            Loop
                        End If
                    End If

                Loop
            Catch ex As Exception
                ' The loop is not re-entered after an exception. The old ranges stay in place for
                ' 60 seconds, then every beam is set to maximum and the thread ends.
                frmDebug.subWriteLogs(" EXCEPTION in subGetKinectScanVectors - :  " & ex.ToString)
                Threading.Thread.Sleep(60000)
                subSetBeamsToMax()
            End Try

        End Sub
        ''' <summary>
        ''' Thread loop for the URG laser. It ends on shutdown, on Hero selection or once a Kinect
        ''' is connected.
        ''' </summary>
        Public Shared Sub subGetURGScanVectors()
            Dim lstIntDistanceData As New List(Of Integer)
            Try
                Threading.Thread.CurrentThread.Priority() = System.Threading.ThreadPriority.AboveNormal
                Threading.Thread.CurrentThread.Name = "GetURGScanVectors"
                Do Until boolShutDown Or boolHeroSelected Or boolKinectConnected
                    If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ==================================== subGetURGScanVectors: START  ")

                    ' Reinitialises when not connected. It also reinitialises when connected but
                    ' with the beams at maximum or the laser off, provided something needs scans:
                    ' SLAM, an arm grab, continuous scanning, localisation or guard mode.
                    If (Not boolURGConnected) Or (boolURGConnected And (boolBeamsSetToMax Or Not boolUrgLaserOn) _
                                                  And (boolSlam Or frmArm.boolGetObjectBusy Or classScanner.ftnContinuousChecked() _
                                                       Or boolLocalizationInProgress Or boolGuardMode)) _
                        Then boolURGConnected = ftnURGInitializeTop()

                    If boolURGConnected And boolUrgLaserOn Then
                        If comURG.IsOpen Then
                            Dim strURGCommand As String = "GD0044072501"
                            Dim intDataLenRequested = 2134  ' bytes
                            Dim strDataReceived As String = ftnUrgXmit(strURGCommand, intDataLenRequested, 300)

                            ' A reply counts only if it is not "ERROR" and has at least the 2134
                            ' characters requested. Anything else fills every beam with maximum
                            ' range.
                            If strDataReceived <> "ERROR" And strDataReceived.Length >= intDataLenRequested Then

                                If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: data received  ")
                                Dim strLines() As String = strDataReceived.Split(vbLf)
                                Dim strDataReceivedLine = ""
                                lstIntDistanceData.Clear()
                                ' Skips the first three lines and appends each later non-empty
                                ' line without its last character. A reply with three lines or
                                ' fewer adds nothing, and the short string then decodes to zeros.
                                For intLines As Integer = Math.Min(3, strLines.Length) To Math.Max(strLines.Length - 1, 0)
                                    If strLines(intLines).Length > 0 Then strDataReceivedLine &= strLines(intLines).Substring(0, strLines(intLines).Length - 1).ToString
                                Next

                                lstIntDistanceData.AddRange(ftnDecodeStr(strDataReceivedLine))

                                Dim intBeamStepLocal As Integer = intBeamStep
                                ' SLAM needs 640 data returns
                                If boolSlam Or boolGuardMode Then intBeamStepLocal = 1

                                For intDegr = 0 To 639 Step intBeamStepLocal

                                    ' Beams run in reverse order: beam 0 reads entry 660 and beam
                                    ' 639 reads entry 21, so the decoded list needs at least 661
                                    ' entries. Ranges above the maximum are kept as they are.
                                    trvScanVectors(intDegr).sngRange = lstIntDistanceData(660 - intDegr)

                                    trvScanVectors(intDegr).sngRange = trvScanVectors(intDegr).sngRange * sngScannerCalCoefficients(intDegr)

                                Next
                                boolBeamsSetToMax = False
                                evntVectorsAreFresh.Set()
                                RaiseEvent evntVectorsReceived()

                            Else
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: ERROR - ftnUrgXmit = failed . strUrgDataReceived = " & strDataReceived)
                                subSetBeamsToMax()
                            End If

                        Else
                            ' An open connection whose port has closed is shut down, so the next
                            ' pass must reinitialise it.
                            frmDebug.subWriteLogs(" subGetURGScanVectors:  comURG is not open ")
                            subSetBeamsToMax()
                            ftnUrgClose()
                            Threading.Thread.Sleep(100)
                        End If
                    ElseIf Not boolURGConnected Then
                        If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: URG not connected   ")
                        Threading.Thread.Sleep(100)
                        Dim tmeEnd As Date = Now.AddSeconds(60)
                        Threading.Thread.CurrentThread.Priority() = System.Threading.ThreadPriority.BelowNormal
                        ' Waits up to 60 seconds at lower priority. It stops early when something
                        ' needs scans, when the robot is driving or moving, or when the URG comes
                        ' up with its laser on. The priority is not raised back afterwards.
                        Do Until Now >= tmeEnd Or boolShutDown Or boolGuardMode _
                      Or (boolURGConnected And boolUrgLaserOn) Or classScanner.ftnContinuousChecked() _
                      Or boolLocalizationInProgress Or boolDrivingToDestination Or tmiMoveInfo.boolBotIsMoving
                            Threading.Thread.Sleep(100)
                        Loop
                    Else
                        ' Connected with the laser off: no scan, no beam change, just a short
                        ' pause before the next pass.
                        If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: Laser is off   ")
                        Threading.Thread.Sleep(100)
                    End If


                    If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: END  ")

                Loop
            Catch ex As Exception
                frmDebug.subWriteLogs(" EXCEPTION in subGetURGScanVectors :  " & ex.ToString)
                ' After an exception the port is closed, every beam is set to maximum and the
                ' thread ends.
                ftnUrgClose()
                subSetBeamsToMax()
            End Try

        End Sub
        ''' <summary>
        ''' The handlers run on the thread that raised the event, so a scan loop does not fetch its
        ''' next scan until all three have returned.
        ''' </summary>
        Public Shared Sub subStartCourseCorrection() Handles Me.evntVectorsReceived
            subCourseCorrection_Top()
        End Sub
        Public Shared Sub subStartCollisionPredictAndDetect() Handles Me.evntVectorsReceived
            subCollisionPredictAndDetect()
        End Sub
        Public Shared Sub subStartMovementDetect() Handles Me.evntVectorsReceived

            ' Checks for movement only in guard mode with the robot still. While the robot moves,
            ' timeOfDetection keeps being reset, so the first alert can come no sooner than 10
            ' seconds after it stops.
            If boolGuardMode And Not tmiMoveInfo.boolBotIsMoving And Not boolMovementDetectBusy Then
                boolMovementDetectBusy = True

                Dim intBeamNum As Integer = 0
                If ftnDetectMovementViaScanner(intBeamNum) Then

                    If Now.Subtract(timeOfDetection).TotalSeconds > 10 Then
                        timeOfDetection = Now

                        ' Rnd returns a value from 0 up to but not including 1, so this picks 0 to
                        ' 3 and chooses one of four phrases.
                        Select Case Int(Rnd() * 4)
                            Case 0
                                subSpeak("play phrase 'What was that?'")
                            Case 1
                                subSpeak("play phrase 'I saw something move'")
                            Case 2
                                subSpeak("play phrase 'Who goes there?'")
                            Case 3
                                subSpeak("play phrase 'Something moved'")
                        End Select
                    End If
                End If
                boolMovementDetectBusy = False
            ElseIf boolGuardMode And tmiMoveInfo.boolBotIsMoving And Not boolMovementDetectBusy Then
                timeOfDetection = Now
            End If

        End Sub
        ''' <summary>
        ''' Decodes three characters per value. Fewer than 1980 characters gives a fixed list of
        ''' zeros.
        ''' </summary>
        Public Shared Function ftnDecodeStr(ByVal strUrgDataReceivedLine As String) As List(Of Integer)
            Dim intDistanceData As New List(Of Integer)

            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDecodeStr: START " & CStr(strUrgDataReceivedLine.Length))

            ' Short input yields 664 zeros, one for each value of 0 to 663.
            If strUrgDataReceivedLine.Length < 1980 Then
                frmDebug.subWriteLogs(" ftnDecodeStr: ERROR ERROR ERROR Incomplete URG data received " & CStr(strUrgDataReceivedLine.Length))
                frmDebug.subWriteLogs(" ftnDecodeStr:                strUrgDataReceivedLine =  " & strUrgDataReceivedLine)
                For intDegr As Integer = 0 To 663
                    intDistanceData.Add(0)
                Next
            Else
                Dim strSixBitEncode As String
                strSixBitEncode = ""
                ' Produces floor(length / 3) + 1 values. For example, 1980 characters give 661
                ' values. The last comes from Substring(1980), which is empty and decodes to 0.
                For intCharCount = 0 To strUrgDataReceivedLine.Length Step 3
                    If intCharCount < strUrgDataReceivedLine.Length - 3 Then
                        strSixBitEncode = strUrgDataReceivedLine.Substring(intCharCount, 3)
                    Else
                        strSixBitEncode = strUrgDataReceivedLine.Substring(intCharCount)
                    End If
                    intDistanceData.Add(ftnDecode(strSixBitEncode))
                Next
            End If
            Return intDistanceData
        End Function

        ''' <summary>
        ''' Each character minus 48 supplies six bits, most significant first. For example, "0A0":
        ''' '0' gives 0, then 'A' (65) gives 17, then the shift gives 1088, and the final '0' adds
        ''' 0, so the result is 1088.
        ''' </summary>
        Public Shared Function ftnDecode(ByVal strSixBitEncode As String) As Integer
            Dim intReturn As Integer = 0

            For Each chrSixBit As Char In strSixBitEncode
                intReturn = intReturn << 6
                ' Clears the low six bits before the next character's bits are ORed in.
                intReturn = intReturn And &HFFFFFFC0
                intReturn = intReturn Or Asc(chrSixBit) - 48
            Next
            Return intReturn
        End Function
    End Class


    ''' <summary>
    ''' True while a scanner is there: the URG, the Kinect, or the Hero's sonar sweep.
    ''' </summary>
    Public Function ftnScannerConnected() As Boolean
        Return boolURGConnected Or boolKinectConnected Or boolHeroSelected
    End Function

    ''' <summary>
    ''' True while one of the scan loops delivers scans: the URG with its laser on or the Kinect,
    ''' no Hero (it stops the loops), and no max-range fill left by a failed scan.
    ''' </summary>
    Public Function ftnScannerEnabled() As Boolean
        ' And binds tighter than Or, so this reads (URG and laser on) or Kinect.
        Return (boolURGConnected And boolUrgLaserOn Or boolKinectConnected) And Not boolHeroSelected And Not boolBeamsSetToMax
    End Function

    ''' <summary>
    ''' Must run before subCalculateScanCalCoefficients, which reads each beam's sngAngle.
    ''' </summary>
    Public Sub subCalculateScanBeamAngles()
        Try

            'find out the angle of each scan beam and put that info into a "beam delta array" angle table

            Dim sngScanBeamDelta479 As Single = sngScanFOV / 640


            For intDegr = 0 To 639

                ' Angles fall from left to right. With a 57 degree field of view and no offset,
                ' beam 0 is 28.5, beam 320 is 0 and beam 639 is about -28.41.
                trvScanVectors(intDegr).sngAngle = sngScanFOV / 2 - sngScanBeamDelta479 * intDegr + intScanOffsetDegrees

            Next

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subCalculateScanBeamAngles :  " & ex.ToString)
        End Try

    End Sub
    Public Sub subCalculateScanCalCoefficients()

        'fill in distance calibration at each beam
        Try
            ' Dividing by 10 and multiplying by 0.3937 turns millimetres into inches. With
            ' sngKinectCalibrate of 1, a reading of 1000 becomes 39.37.
            Dim sngCalibrate As Single = sngKinectCalibrate / 10 * 0.3937
            ' This is scaled so the factor is 1 at angle 0 and 1 + sngKinectCurveAdjust at the
            ' edge of the field of view.
            Dim sngCurveAdjust As Single = sngKinectCurveAdjust / (sngScanFOV / 2) ^ 1.4
            For intBeamNum = 0 To 639
                ' Both scan loops multiply their raw readings by these factors, so the URG ranges
                ' also pass through this Kinect calibration.
                sngScannerCalCoefficients(intBeamNum) = sngCalibrate * (1 + sngCurveAdjust * Math.Abs(trvScanVectors(intBeamNum).sngAngle) ^ 1.4)
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subCalculateScanCalCoefficients :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Fills all 640 beams with the maximum range and sets the flag. ftnScannerEnabled then reports
    ''' false until a loop stores a good scan and clears the flag.
    ''' </summary>
    Public Sub subSetBeamsToMax()
        Try
            For intDegr = 0 To 639
                trvScanVectors(intDegr).sngRange = intScanVectorsMaxRangeInches
            Next
            boolBeamsSetToMax = True
        Catch ex As Exception
            ' The flag is set even if the fill throws, so the scanner is still reported as not
            ' delivering scans.
            boolBeamsSetToMax = True
            frmDebug.subWriteLogs(" EXCEPTION in subSetBeamsToMax :  " & ex.ToString)
        End Try
    End Sub

End Module
End Namespace
