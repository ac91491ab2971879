' Finds, starts, stops and monitors a Kinect sensor, and turns its depth frames into a fan of 128
' range readings. ftnKinectInitializeTop is the guarded entry point. It refreshes the status label
' and runs ftnKinectInit only when no sensor counts as connected. ftnKinectInit connects, which
' first stops any previous sensor, then starts the sensor and enables the depth stream. After
' that, each depth frame raises subGetKinectDepthData, which samples one image row, scales it into
' trvScanVectors and signals evntVectorsAreFresh. Two flags keep frame handling and initialization
' from overlapping.
Imports Microsoft.Kinect

Namespace TorreRio
Module modKinect

    '==============================================================================================================
    Public Class classKinect


        ''' <summary>
        ''' Stamped together with the accelerometer distance reset in ftnKinectInit, marking when
        ''' that distance was last zeroed.
        ''' </summary>
        Private timeAccelerometerDistanceUpdated As Date
        Private boolFaceReplyInProgress As Boolean = False
        Private audioStream As IO.Stream
        ''' <summary>
        ''' Set for the length of ftnKinectInitializeTop. subGetKinectDepthData drops every frame
        ''' that arrives while it is True.
        ''' </summary>
        Private boolKinectInitializationInProgress As Boolean = False

        '==============================================================================================================
        Public Function ftnKinectInitializeTop() As Boolean
            On Error Resume Next
            ftnKinectInitializeTop = False
            If Not boolKinectInitializationInProgress And Not boolGetKinectDataRunning And Not boolShutDown Then

                boolKinectInitializationInProgress = True      'suppress calls during initialization 

                ' Refreshes boolKinectConnected from the live sensor before deciding, so a sensor
                ' that stopped or was unplugged is reinitialized.
                subReportSensorStatus()
                If Not boolKinectConnected Then
                    ftnKinectInitializeTop = ftnKinectInit()
                    subReportSensorStatus()
                Else
                    ftnKinectInitializeTop = True
                End If

            Else
                ftnKinectInitializeTop = True
            End If
            boolKinectInitializationInProgress = False      'end of this initialization 
        End Function

        '==============================================================================================================
        Public Function ftnKinectInit() As Boolean
            ' The result is only whether the sensor started. The depth stream is enabled even when
            ' that start failed.
            On Error Resume Next
            ftnKinectInit = False
            subConnectSensor()
            If boolKinectConnected Then
                ftnKinectInit = ftnKinectRun()
                subEnableDepthStream()

                ' Restarts accumulated accelerometer distance from zero and takes the current
                ' average as the new baseline offset, so motion is measured from this moment.
                tv4AccelerometerDistance.W = 0
                tv4AccelerometerDistance.X = 0
                tv4AccelerometerDistance.Y = 0
                tv4AccelerometerDistance.Z = 0
                tv4AccelerometerOffset = tv4AccelerometerAverage
                timeAccelerometerDistanceUpdated = Now()

            End If

        End Function  'ftnKinectInit

        '==============================================================================================================
        Public Sub subConnectSensor()
            On Error Resume Next

            ' Stops and unhooks whatever sensor was held before picking one, so the depth handler
            ' is removed from the old sensor first.
            ftnKinectStop()     'Stop Sensor

            ' Picks the first sensor whose status is Connected. A non-connected sensor earlier in
            ' the list clears K_Sensor, but a later connected one overwrites that.
            For Each K_Sensor_check In KinectSensor.KinectSensors
                If K_Sensor_check.Status = KinectStatus.Connected Then 'see if it is connected
                    K_Sensor = K_Sensor_check
                    Exit For
                Else
                    K_Sensor = Nothing      'if no Kinect found reset object
                End If
            Next
            ' Waits up to 5 s for a sensor still in Initializing to settle before its status is
            ' read.
            ftnKinectWaitInitializing()
            boolKinectConnected = (K_Sensor.Status = KinectStatus.Connected)

            If boolKinectConnected Then
                classScanner.subUpdateScannerStatusLabel("Operating.", Color.Green)
            End If

        End Sub 'subConnectSensor

        '==============================================================================================================
        Public Sub subReportSensorStatus()
            On Error Resume Next

            ' Throws when K_Sensor is Nothing. On Error Resume Next skips the line, and the first
            ' branch below then covers that case.
            boolKinectConnected = (K_Sensor.Status = KinectStatus.Connected)

            If K_Sensor Is Nothing Then
                classScanner.subUpdateScannerStatusLabel("No available Kinect!", Color.Red)
                boolKinectConnected = False

            ElseIf K_Sensor.Status = KinectStatus.Disconnected Then
                classScanner.subUpdateScannerStatusLabel("No available Kinect!", Color.Red)
                boolKinectConnected = False

            ElseIf K_Sensor.Status = KinectStatus.NotPowered Then
                classScanner.subUpdateScannerStatusLabel("Kinect not powered!", Color.Red)
                boolKinectConnected = False

            ElseIf K_Sensor.Status = KinectStatus.Error Then
                classScanner.subUpdateScannerStatusLabel("Kinect error detected!", Color.Red)
                boolKinectConnected = False

            ElseIf K_Sensor.Status = KinectStatus.InsufficientBandwidth Then
                classScanner.subUpdateScannerStatusLabel("Kinect insufficient bandwidth!", Color.Red)
                boolKinectConnected = False

            ElseIf K_Sensor.Status = KinectStatus.NotReady Then
                classScanner.subUpdateScannerStatusLabel("Kinect not ready!", Color.Red)
                boolKinectConnected = False

            ElseIf Not K_Sensor.IsRunning Then
                classScanner.subUpdateScannerStatusLabel("Kinect Not running!", Color.Red)
                boolKinectConnected = False

            ElseIf Not boolKinectConnected Then
                classScanner.subUpdateScannerStatusLabel("Kinect unknown error!", Color.Red)
            Else
                classScanner.subUpdateScannerStatusLabel("Operating.", Color.Green)
            End If

        End Sub

        '==============================================================================================================
        Public Function ftnKinectWaitInitializing() As Boolean
            On Error Resume Next
            ftnKinectWaitInitializing = False
            If K_Sensor Is Nothing Then
                ftnKinectWaitInitializing = False
            Else
                ' Polls every 50 ms for at most 5 s, about 100 passes. DoEvents keeps the form
                ' responsive during the wait.
                Dim timeUntilRetry As Date = Now.AddMilliseconds(5000)

                'get in loop until initialization is complete - something is wrong if it does not initialize in a few seconds 
                Do Until K_Sensor.Status <> KinectStatus.Initializing Or boolShutDown Or Now > timeUntilRetry
                    classScanner.subUpdateScannerStatusLabel("Kinect Initializing!", Color.Red)
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(50)
                Loop

                'check if the initialization is eventually successful
                ftnKinectWaitInitializing = (K_Sensor.Status <> KinectStatus.Initializing)
            End If
        End Function 'ftnKinectWaitInitializing

        '==============================================================================================================
        Public Function ftnKinectRun() As Boolean
            On Error Resume Next
            ftnKinectRun = False
            If K_Sensor Is Nothing Then
                Exit Function
            Else
                Dim timeUntilRetry As Date = Now.AddMilliseconds(5000)

                ' Turns the infrared emitter back on, since ftnKinectStop forces it off.
                K_Sensor.ForceInfraredEmitterOff = False
                'get in loop until the sensor is running - something is wrong if it does not start in a few seconds 
                Do Until K_Sensor.IsRunning Or boolShutDown Or Now > timeUntilRetry
                    ' Start is called again on every pass until IsRunning turns True or 5 s pass.
                    K_Sensor.Start()
                    classScanner.subUpdateScannerStatusLabel("Kinect Starting!", Color.Red)
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(50)
                Loop
                'check if the start is eventually successful
                ftnKinectRun = K_Sensor.IsRunning
            End If

        End Function  'ftnKinectRun

        '==============================================================================================================
        Public Function ftnKinectStop() As Boolean
            On Error Resume Next
            ftnKinectStop = False
            If K_Sensor Is Nothing Then
                Exit Function

            Else
                ' Disables the emitter, streams and audio before stopping, and detaches the depth
                ' handler so no frame callback runs during the stop.
                K_Sensor.ForceInfraredEmitterOff = True
                K_Sensor.ColorStream.Disable()
                K_Sensor.DepthStream.Disable()
                K_Sensor.AudioSource.Stop()
                RemoveHandler K_Sensor.DepthFrameReady, AddressOf subGetKinectDepthData 'Turn OFF get measurement event


                Dim timeUntilRetry As Date = Now.AddMilliseconds(5000)
                Do Until Not K_Sensor.IsRunning Or boolShutDown Or Now > timeUntilRetry Or K_Sensor Is Nothing
                    K_Sensor.Stop()
                    classScanner.subUpdateScannerStatusLabel("Stopping!", Color.Red)
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(50)
                Loop
                subWait(1000)

                ' True only if the sensor really stopped within the retry window and the 1 s wait.
                ftnKinectStop = Not K_Sensor.IsRunning  'return stop status

                If Not K_Sensor.IsRunning Then classScanner.subUpdateScannerStatusLabel("Kinect Stoped!", Color.Red)

            End If
        End Function 'ftnKinectStop

        '==============================================================================================================
        Public Sub subEnableDepthStream()
            On Error Resume Next
            If K_Sensor Is Nothing Then Exit Sub
            K_Sensor.ForceInfraredEmitterOff = False
            K_Sensor.ColorStream.Disable()

            ' Hooks the handler before enabling the stream so the first frames are caught. Each
            ' connect runs ftnKinectStop first, which unhooks the handler from the sensor it
            ' holds.
            AddHandler K_Sensor.DepthFrameReady, AddressOf subGetKinectDepthData
            ' The 640-pixel row width here is what the fixed sample indices in
            ' subGetKinectDepthData rely on.
            K_Sensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30)
            K_Sensor.DepthStream.Range = DepthRange.Default
            ' Clears a busy flag that may be left over from an earlier session, so new frames are
            ' not rejected.
            boolGetKinectDataRunning = False
            K_Sensor.ElevationAngle = intDefaultElevation

        End Sub 'subEnableDepthStream

        '==============================================================================================================
        Private intScanVectors(0 To 128) As Integer
        Const intMiddleDepthSample As Integer = 204800
        Private boolGetKinectDataRunning As Boolean = False

        ''' <summary>
        ''' Runs once per depth frame. It drops the frame if initialization or a previous frame is
        ''' still in progress. If no frame could be opened, the previous intScanVectors values are
        ''' scaled and signalled again as fresh.
        ''' </summary>
        Public Sub subGetKinectDepthData(ByVal sender As Object, ByVal e As DepthImageFrameReadyEventArgs)
            Try

                If boolKinectInitializationInProgress Or boolGetKinectDataRunning Then Exit Sub
                boolGetKinectDataRunning = True

                Dim srtVector As Short
                Dim srtPixel As Short
                Dim srtPixelOffset As Short

                Using K_imageFrame As DepthImageFrame = e.OpenDepthImageFrame
                    If K_imageFrame IsNot Nothing Then
                        ' Copies the whole frame into a buffer sized from the frame itself before
                        ' reading the samples.
                        Dim K_pixelData(0 To K_imageFrame.PixelDataLength - 1) As DepthImagePixel
                        K_imageFrame.CopyDepthImagePixelDataTo(K_pixelData)

                        ' Samples 128 pixels spaced 5 apart from index 204800 to 205435. Because
                        ' 204800 is a multiple of 640, they all lie in one row of the 640-wide
                        ' frame. The order is reversed: pixel 10 reads index 204850 and is stored
                        ' in vector 117.
                        For srtPixel = 0 To 127
                            srtPixelOffset = 5 * srtPixel
                            srtVector = 127 - srtPixel
                            intScanVectors(srtVector) = K_pixelData(Int(intMiddleDepthSample + srtPixelOffset)).Depth 'remove player index

                        Next
                        K_imageFrame.Dispose()
                    End If
                End Using

                For j As Short = 0 To 127
                    ' Each vector has its own calibration coefficient, applied before converting
                    ' from centimetres to map units.
                    trvScanVectors(j).sngRange = ftnCmToMapUnits(intScanVectors(j) * sngKinectCalCoefficients(j))
                Next
                evntVectorsAreFresh.Set() 'signal other threads that vectors are fresh
                boolGetKinectDataRunning = False

            Catch ex As Exception

                ' Clears the busy flag so one failed frame does not block all later frames.
                boolGetKinectDataRunning = False
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subGetKinectDepthData")
            End Try

        End Sub  'subGetKinectDepthData

    End Class
End Module
End Namespace
