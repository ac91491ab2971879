' Brings up a Kinect sensor for depth scanning. ftnKinectInitializeTop stops any current sensor
' and uses subConnectKinect to pick the first sensor reporting Connected, then waits for it to
' leave Initializing. It then starts the sensor with ftnKinectRun and, on success, enables only
' the depth stream and sets the scan parameters. K_Sensor and boolKinectConnected carry the result
' between these routines. An exception in initialization or connection sets
' boolKinectDriversInstalled to False, and every routine then does nothing.
Imports Microsoft.Kinect

Namespace TorreRio
Module modIF_Kinect

    ''' <summary>
    ''' Checked first by every routine here; once set False by an exception, nothing resets it in
    ''' this module.
    ''' </summary>
    Public boolKinectDriversInstalled As Boolean = True

    'this set to true prevents multiple entry into the the initialization code which can cause problems
    Private boolKinectInitializationInProgress As Boolean = False

    ''' <summary>
    ''' Returns boolKinectConnected. When the guard skips the work, because of a re-entrant call,
    ''' shutdown or missing drivers, the previous connection state is returned.
    ''' </summary>
    Public Function ftnKinectInitializeTop() As Boolean

        'This routine should initialize the Kinect
        'after the system settings are manually changed

        Try

            ftnKinectInitializeTop = False

            If boolKinectDriversInstalled = True AndAlso (boolKinectInitializationInProgress = False And boolShutDown = False) Then

                boolKinectInitializationInProgress = True

                'Kinect Initialize commands
                subConnectKinect()
                ' The connection flag is overwritten by whether the sensor actually started, not
                ' by the status check in subConnectKinect.
                boolKinectConnected = ftnKinectRun()
                If boolKinectConnected = True Then
                    ' Stream and scan settings are applied only when the sensor is running.
                    subEnableDepthStream()
                    sngScanFOV = 58.5 'Task #491
                    subRecalculateVariables()                            'Task 381
                    subCalculateScanBeamAngles()                         'Task 286, 381
                    subCalculateScanCalCoefficients()
                    intScanVectorsMaxRangeInches = 177
                    intScanVectorsMinRangeInches = 20
                End If

                ' With no sensor there is no status to log (reading it would disable the Kinect
                ' below until the program restarts).
                If boolDebugKinect = True And K_Sensor IsNot Nothing Then
                    frmDebug.subWriteLogs(Now & " ====================ftnKinectInitializeTop==================================")
                    frmDebug.subWriteLogs(" ftnKinectInitializeTop post Run: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                    frmDebug.subWriteLogs(" ftnKinectInitializeTop End: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                End If

                boolKinectInitializationInProgress = False

            End If

            ' Also runs when the guard above was False.
            ftnKinectInitializeTop = boolKinectConnected

        Catch ex As Exception
            ' A failure here disables the Kinect for the rest of the run.
            boolKinectDriversInstalled = False
            frmDebug.subWriteLogs(" EXCEPTION in ftnKinectInitializeTop :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Replaces K_Sensor with the first sensor whose status is Connected and sets
    ''' boolKinectConnected from that status.
    ''' </summary>
    Public Sub subConnectKinect()

        Dim potentialSensor As KinectSensor

        Try
            If boolKinectDriversInstalled = True Then

                ' The current sensor is stopped before it may be replaced by the loop below.
                ftnKinectStop()
                ' With no sensor in the list (unplugged) the one stopped above is let go too.
                If KinectSensor.KinectSensors.Count = 0 Then K_Sensor = Nothing

                ' Example: if the first sensor is NotPowered and the second Connected, K_Sensor
                ' ends as the second. If none is Connected it ends as Nothing.
                For Each potentialSensor In KinectSensor.KinectSensors
                    ' Pauses 200 ms before checking each sensor's status.
                    subWait_ms(200)
                    frmDebug.subWriteLogs(" subConnectKinect: potentialSensor = " & potentialSensor.ToString)
                    If potentialSensor.Status = KinectStatus.Connected Then
                        K_Sensor = potentialSensor
                        Exit For
                    Else
                        K_Sensor = Nothing
                        frmDebug.subWriteLogs(" subConnectKinect: K_Sensor = nothing " & potentialSensor.Status.ToString)
                    End If
                Next potentialSensor

                ' Waits up to 1000 ms for the chosen sensor to leave Initializing before its
                ' status is read.
                ftnKinectWaitInitializing()

                If K_Sensor IsNot Nothing Then
                    If boolDebugKinect = True Then frmDebug.subWriteLogs(" subConnectKinect: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                    boolKinectConnected = K_Sensor.Status = KinectStatus.Connected
                    If boolKinectConnected = True Then
                        frmDebug.subWriteLogs(" subConnectKinect: Kinect connected")
                    Else
                        If boolDebugKinect = True Then frmDebug.subWriteLogs(" subConnectKinect: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                    End If
                Else
                    boolKinectConnected = False
                    If boolDebugKinect = True Then frmDebug.subWriteLogs(" subConnectKinect: Kinect Sensor not detected. ")
                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subConnectKinect :  " & ex.ToString)
            boolKinectDriversInstalled = False
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when there was nothing to stop or the sensor was not running, and False when a
    ''' running sensor had to be stopped.
    ''' </summary>
    Public Function ftnKinectStop() As Boolean

        Try

            ftnKinectStop = True
            If boolKinectDriversInstalled = True AndAlso K_Sensor IsNot Nothing Then

                ftnKinectStop = Not K_Sensor.IsRunning
                If K_Sensor.IsRunning = True Then
                    K_Sensor.Stop()
                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnKinectStop :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Polls every 50 ms for up to 1000 ms and returns True once the sensor is no longer
    ''' Initializing.
    ''' </summary>
    Public Function ftnKinectWaitInitializing() As Boolean

        Dim datExpireTime As Date

        Try

            If boolKinectDriversInstalled = True Then

                ftnKinectWaitInitializing = False
                If K_Sensor IsNot Nothing Then
                    If boolDebugKinect = True Then frmDebug.subWriteLogs(" ftnKinectWaitInitializing: Start!")

                    datExpireTime = Now.AddMilliseconds(1000)
                    Do Until K_Sensor.Status <> KinectStatus.Initializing Or boolShutDown = True Or Now > datExpireTime
                        Threading.Thread.Sleep(50)
                    Loop

                    ftnKinectWaitInitializing = K_Sensor.Status <> KinectStatus.Initializing
                End If
                If boolDebugKinect = True Then frmDebug.subWriteLogs(" ftnKinectWaitInitializing: Kinect Sensor Status: " & K_Sensor.Status.ToString)

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnKinectWaitInitializing :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Keeps calling Start every 50 ms for up to 1000 ms until the sensor reports running, and
    ''' returns IsRunning.
    ''' </summary>
    Public Function ftnKinectRun() As Boolean

        Dim datExpireTime As Date

        Try

            ftnKinectRun = False
            If boolDebugKinect = True Then frmDebug.subWriteLogs(" ftnKinectRun Start: " & K_Sensor.Status.ToString)

            If boolKinectDriversInstalled = True AndAlso K_Sensor IsNot Nothing Then

                ' The emitter must be on for depth data.
                K_Sensor.ForceInfraredEmitterOff = False

                datExpireTime = Now.AddMilliseconds(1000)
                Do Until K_Sensor.IsRunning = True Or boolShutDown = True Or Now > datExpireTime
                    K_Sensor.Start()
                    Threading.Thread.Sleep(50)
                Loop

                If boolDebugKinect = True Then frmDebug.subWriteLogs(" ftnKinectRun End: " & K_Sensor.Status.ToString)

                ftnKinectRun = K_Sensor.IsRunning

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnKinectRun :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Sets the running sensor to depth-only capture: color and skeleton streams are disabled,
    ''' depth runs at 640x480 and 30 frames per second, and the tilt uses intDefaultElevation.
    ''' </summary>
    Public Sub subEnableDepthStream()

        Try

            If boolKinectDriversInstalled = True AndAlso K_Sensor IsNot Nothing Then
                If boolDebugKinect = True Then frmDebug.subWriteLogs(" subEnableDepthStream Start ")
                K_Sensor.ForceInfraredEmitterOff = False
                K_Sensor.ColorStream.Disable()
                K_Sensor.SkeletonStream.Disable()
                K_Sensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30)
                K_Sensor.DepthStream.Range = DepthRange.Default
                K_Sensor.ElevationAngle = intDefaultElevation 'Task #458 Set the elevation angle for each image captures
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subEnableDepthStream :  " & ex.ToString)
        End Try

    End Sub

End Module
End Namespace
