' Shared helpers for the bot's grid map: wrapping angles and measuring bearings and turns,
' converting between cells, map units, inches and centimetres, projecting map points from poses
' with trig lookup tables, tracing grid lines, averaging pose estimates, and waiting or pumping
' messages from the right thread. The functions read global settings such as strUnits,
' sngGridSize, the lookup tables and the navigation map, and several of them hold state between
' calls. Some calls depend on order: subGenerateTrigTable must fill the tables before any
' projection, subRecalculateVariables must run after units, grid or bot size change,
' ftnFirstPointOnLine must run before ftnNextPointOnLine, and subCalculateKinectBeamAngles must
' run before subCalculateKinectCoefficients.
Namespace TorreRio
Public Module modUtilities

    ''' <summary>
    ''' The running average location that ftnFindAvgPose keeps between calls, held unrounded so that
    ''' rounding to cells does not build up as more poses are folded in.
    ''' </summary>
    Dim dblAvgPoseX As Double
    Dim dblAvgPoseY As Double
    ''' <summary>
    ''' State of the grid line tracer. ftnFirstPointOnLine sets the deltas, step signs and error
    ''' term, and each ftnNextPointOnLine carries on from them. One line must therefore be traced to
    ''' its end before another is started, and no two threads may trace at the same time.
    ''' </summary>
    Public dx, dy, e2, sx, sy, Err As Short
    ''' <summary>
    ''' Signature used to hand the parameterless pump and pause routines to Invoke so that they run
    ''' on the window's thread.
    ''' </summary>
    Delegate Sub DelegateSubMainThread()

    ''' <summary>
    ''' Wraps by whole turns into 0 to 359 (0 up to, but not including, 360 for the Single and
    ''' Double overloads): -30 gives 330 and 725 gives 5. Each loop pass moves the angle by one
    ''' turn, so a far-out input takes many passes.
    ''' </summary>
    Public Function ftnConvertTo360(ByVal intAngle As Short) As Short
        While intAngle >= 360
            intAngle -= 360
        End While
        While intAngle < 0
            intAngle += 360
        End While
        Return intAngle
    End Function

    Public Function ftnConvertTo360(ByVal sngAngle As Single) As Single
        While sngAngle >= 360
            sngAngle = sngAngle - 360
        End While
        While sngAngle < 0
            sngAngle = sngAngle + 360
        End While
        Return sngAngle
    End Function

    Public Function ftnConvertTo360(ByVal dblAngle As Double) As Double
        While dblAngle >= 360
            dblAngle = dblAngle - 360
        End While
        While dblAngle < 0
            dblAngle = dblAngle + 360
        End While
        Return dblAngle
    End Function

    ''' <summary>
    ''' Wraps into -180 to 180, and both ends can come back: 270 gives -90, -190 gives 170, 180
    ''' stays 180 and -180 stays -180.
    ''' </summary>
    Public Function ftnConvertTo180(ByVal intAngle As Short) As Short
        While intAngle > 180
            intAngle -= 360
        End While
        While intAngle < -180
            intAngle += 360
        End While
        If intAngle = 360 Then intAngle = 0
        Return intAngle
    End Function

    Public Function ftnConvertTo180(ByVal sngAngle As Single) As Single
        While sngAngle > 180
            sngAngle = sngAngle - 360
        End While
        While sngAngle < -180
            sngAngle = sngAngle + 360
        End While
        If sngAngle = 360 Then sngAngle = 0
        Return sngAngle
    End Function

    ''' <summary>
    ''' Passes the value through the Single overload, so the result has only Single precision.
    ''' </summary>
    Public Function ftnConvertTo180(ByVal dblAngle As Double) As Double
        Return ftnConvertTo180(CSng(dblAngle))
    End Function

    ''' <summary>
    ''' Takes the straight-line distance in cells and scales it by sngGridSize into map units, so a
    ''' delta of (3,4) gives 5 × sngGridSize. The products are formed as Double so that squaring the
    ''' Short deltas cannot overflow.
    ''' </summary>
    Public Function ftnDistanceBetweenLocations(ByVal tmcLocation1 As typeMapCoordinate, ByVal tmcLocation2 As typeMapCoordinate) As Single
        Dim intDeltaX, intDeltaY As Short
        intDeltaX = tmcLocation2.X - tmcLocation1.X
        intDeltaY = tmcLocation2.Y - tmcLocation1.Y
        Return (Math.Sqrt(CDbl(intDeltaX) * intDeltaX + CDbl(intDeltaY) * intDeltaY) * sngGridSize)
    End Function

    ''' <summary>
    ''' Map units are inches only when strUnits is "inch" and are treated as centimetres otherwise,
    ''' so 10 map units in a cm map give 3.937 inches.
    ''' </summary>
    Public Function ftnMapUnitsToInches(ByVal sngDistanceInMapUnits As Single) As Single
        If strUnits = "inch" Then
            Return sngDistanceInMapUnits
        Else
            Return sngDistanceInMapUnits * 0.3937
        End If
    End Function

    ''' <summary>
    ''' Map units are centimetres only when strUnits is "cm" and are treated as inches otherwise, so
    ''' 10 map units in an inch map give 25.4 cm.
    ''' </summary>
    Public Function ftnMapUnitsToCm(ByVal sngDistanceInMapUnits As Single) As Single
        If strUnits = "cm" Then
            Return sngDistanceInMapUnits
        Else
            Return sngDistanceInMapUnits * 2.54
        End If
    End Function

    Public Function ftnInchesToCm(ByVal sngInches As Single) As Single
        Return sngInches * 2.54
    End Function

    Public Function ftnCmToInches(ByVal sngCm As Single) As Single
        Return sngCm * 0.3937
    End Function

    ''' <summary>
    ''' The argument is a length in inches. In a cm map it is scaled by 2.54, so 5 inches become
    ''' 12.7 map units, and in any other map it is returned unchanged.
    ''' </summary>
    Public Function ftnInchesToMapUnits(ByVal sngDistanceInMapUnits As Single) As Single
        If strUnits = "cm" Then
            Return sngDistanceInMapUnits * 2.54
        Else
            Return sngDistanceInMapUnits
        End If
    End Function

    ''' <summary>
    ''' The argument is a length in centimetres. It is returned unchanged in a cm map and scaled by
    ''' 0.3937 otherwise, so 10 cm become 3.937 map units in an inch map.
    ''' </summary>
    Public Function ftnCmToMapUnits(ByVal sngDistanceInMapUnits As Single) As Single
        If strUnits = "cm" Then
            Return sngDistanceInMapUnits
        Else
            Return sngDistanceInMapUnits * 0.3937
        End If
    End Function

    ''' <summary>
    ''' Busy-waits while pumping messages so the window keeps responding, and it returns early once
    ''' boolShutDown is set. Off the window's thread, each pass marshals a pump through
    ''' subDoEventsOnMainThread, so a pass also includes that routine's 50 ms sleep. Errors raised
    ''' while pumping are ignored.
    ''' </summary>
    Public Sub subWait(ByVal intMillseconds As Integer)
        On Error Resume Next
        Dim dateTimeMax As Date
        dateTimeMax = Now.AddMilliseconds(intMillseconds)
        Do
            If frmTorreRioTop.InvokeRequired Then
                subDoEventsOnMainThread()
            Else
                subDoEventsIfMainThread()
            End If
        Loop Until Now > dateTimeMax Or boolShutDown
        dateTimeMax = Nothing
    End Sub

    ''' <summary>
    ''' subWait on the window's thread; other threads, which have no messages to pump, sleep.
    ''' </summary>
    Public Sub subWait_ms(ByVal intMillseconds As Integer)
        If Threading.Thread.CurrentThread.Name = "threadTorreRioTop" Then
            subWait(intMillseconds)
        Else
            Threading.Thread.Sleep(intMillseconds)
        End If
    End Sub

    ''' <summary>
    ''' The laptop's battery in percent; 999, the value that stands for unknown, where Windows
    ''' Forms cannot read the power status (Mono on Linux).
    ''' </summary>
    Public Function ftnLaptopBatteryPercent() As Single
        Try
            ' BatteryLifePercent is a fraction from 0 to 1, so it is scaled to percent and
            ' truncated: 0.874 gives 87.
            Return Int(SystemInformation.PowerStatus.BatteryLifePercent * 100)
        Catch ex As NotImplementedException
            Return 999
        End Try
    End Function

    Public Function ftnLaptopCharging() As Boolean
        Try
            ' Returns False both when the battery is not charging and when the status cannot be
            ' read.
            Return SystemInformation.PowerStatus.BatteryChargeStatus = BatteryChargeStatus.Charging
        Catch ex As NotImplementedException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Seconds since the move command under way was sent.
    ''' </summary>
    Public Function ftnElapsedTimeS() As Single
        ' Measured from timeMoveCommandSent, which ftnSetMoveInfo resets only when boolMoving is
        ' True, so after a stop the count still runs from the last start.
        Return CSng(Now.Subtract(tmiMoveInfo.timeMoveCommandSent).TotalSeconds)
    End Function

    ''' <summary>
    ''' Lock that serialises writes to tmiMoveInfo in ftnSetMoveInfo and reads of it in
    ''' ftnGetMoveInfo.
    ''' </summary>
    Private objMoveInfoLock As New Object
    ''' <summary>
    ''' Records the move under way. A move that starts takes a new command time; while the flag
    ''' is set the command counts as in progress.
    ''' </summary>
    Public Function ftnSetMoveInfo(ByVal tomTypeOfMove As TypeOfMove, ByVal tbpStartingPose As typeBotPose, ByVal tbpTargetPose As typeBotPose, _
                                   ByVal boolMoving As Boolean, Optional ByVal sngBotLinearVelocity As Single = -1) As typeMoveInfo
        SyncLock objMoveInfoLock
            If boolMoving Then tmiMoveInfo.timeMoveCommandSent = Now
            tmiMoveInfo.tomTypeOfMove = tomTypeOfMove
            tmiMoveInfo.tbpStartingPose = tbpStartingPose
            tmiMoveInfo.tbpTargetPose = tbpTargetPose
            tmiMoveInfo.boolBotIsMoving = boolMoving
            tmiMoveInfo.boolMoveCommandInProgress = boolMoving
            ' A negative velocity, such as the default -1, leaves the stored velocity as it was.
            If sngBotLinearVelocity >= 0 Then tmiMoveInfo.sngBotLinearVelocity = sngBotLinearVelocity
            ' Copies the flag into the global boolBotIsMoving for code that reads that global
            ' rather than the move record.
            boolBotIsMoving = boolMoving
            Return tmiMoveInfo
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the record under the same lock that ftnSetMoveInfo writes under.
    ''' </summary>
    Public Function ftnGetMoveInfo() As typeMoveInfo
        SyncLock objMoveInfoLock
            Return tmiMoveInfo
        End SyncLock
    End Function

    ''' <summary>
    ''' Locks bmpMap for direct reading and writing as 32-bit pixels until subUnLockMap.
    ''' </summary>
    Public Function ftnLockMap() As Imaging.BitmapData
        ' Each ftnLockMap must be paired with subUnLockMap on the returned data. That call writes
        ' the pixels back to bmpMap and clears boolMapLocked.
        boolMapLocked = True
        Return bmpMap.LockBits(New Rectangle(0, 0, bmpMap.Width, bmpMap.Height), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
    End Function

    Public Sub subUnLockMap(ByVal bmpdMapData As Imaging.BitmapData)
        bmpMap.UnlockBits(bmpdMapData)
        boolMapLocked = False
    End Sub

    ''' <summary>
    ''' Recomputes everything derived from the bot size, speeds, units and grid size.
    ''' </summary>
    Public Sub subRecalculateVariables()
        subRecalculateBotSpeeds()

        ' One sigma is five inches expressed in map units, so it is 12.7 in a cm map; the 1.5 and
        ' 2 sigma values scale from it.
        sngOneSigma = ftnInchesToMapUnits(5)
        sngOneDotFiveSigma = 1.5 * sngOneSigma
        sngTwoSigma = 2 * sngOneSigma
        sngOneInch = ftnInchesToMapUnits(1)
        sngTwoInches = ftnInchesToMapUnits(2)
        sngThreeInches = ftnInchesToMapUnits(3)
        sngFourInches = ftnInchesToMapUnits(4)
        sngFiveInches = ftnInchesToMapUnits(5)
        sngSixInches = ftnInchesToMapUnits(6)
        sngTenInches = ftnInchesToMapUnits(10)
        sngFifteenInches = ftnInchesToMapUnits(15)
        sngTwentyFiveInches = ftnInchesToMapUnits(25)
        sngFortyInches = ftnInchesToMapUnits(40)
        sngSixtyFiveInches = ftnInchesToMapUnits(65)

        ' In cells: the bot radius, then the clearances a path keeps from a wall.
        sngBotRadius = sngBotDiameter / 2
        sngBotRadiusSquared = (sngBotRadius / sngGridSize) ^ 2
        sngTwoInchesGrid = sngTwoInches / sngGridSize
        sngTenInchesGrid = sngTenInches / sngGridSize
        ' The clearances are squared cell counts, so callers can compare squared cell offsets
        ' without taking roots. For example, with an inch map, a bot diameter of 40 and a grid of
        ' 2: the radius is 20, the safe clearance is ((20+1)/2)^2 = 110.25, stored as 110, the
        ' totally safe distance is Ceiling(26/2) = 13, and its square is 169.
        intSafeDistanceFromWallSquared = CInt(((sngBotRadius + sngOneInch) / sngGridSize) ^ 2)
        intSaferDistanceFromWallSquared = CInt(((sngBotRadius + sngThreeInches) / sngGridSize) ^ 2)
        intTotallySafeDistanceFromWall = CInt(Math.Ceiling((sngBotRadius + sngSixInches) / sngGridSize))
        intTotallySafeDistanceFromWallSquared = intTotallySafeDistanceFromWall * intTotallySafeDistanceFromWall
        sngOneSigmaSquared = (sngOneSigma / sngGridSize) ^ 2

        ' The table is rebuilt only when its size changes: subInitParticles times 50,000 calls
        ' of this sub to cap the bot's speeds, and the timed work must stay light.
        If intSquareDistanceArray Is Nothing OrElse UBound(intSquareDistanceArray, 1) <> intTotallySafeDistanceFromWall Then
            ' The table holds x²+y² for offsets from 0 to intTotallySafeDistanceFromWall on each
            ' axis, so a distance of 13 gives 14 by 14 entries, with (3,4) holding 25.
            ReDim intSquareDistanceArray(intTotallySafeDistanceFromWall, intTotallySafeDistanceFromWall)
            For intX As Integer = 0 To intTotallySafeDistanceFromWall
                For intY As Integer = 0 To intTotallySafeDistanceFromWall
                    intSquareDistanceArray(intX, intY) = intX * intX + intY * intY
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills sine and cosine for every tenth of a degree, indexed by degrees × 10, writing indices
    ''' 0 through 3600. Index 3600 matters because the projection functions convert angle × 10 to
    ''' Short with rounding, so 359.97 reaches 3600. This must run before any of the location
    ''' projections.
    ''' </summary>
    Public Sub subGenerateTrigTable()
        Dim intCount As Int16

        For intCount = 0 To 3600
            sngSineLookupTable(intCount) = CSng(Math.Sin(ftnDegreeToRadian(intCount / 10)))
            sngCoSineLookupTable(intCount) = CSng(Math.Cos(ftnDegreeToRadian(intCount / 10)))
        Next

    End Sub

    Public Sub subRecalculateBotSpeeds()
        ' The planned velocity becomes the current one. The ramp time is t = v/a and the ramp
        ' distance is ½·a·t², converted from centimetres to map units: v = 40 and a = 20 give t =
        ' 2 and 40 cm.
        sngBotLinearVelocity = sngBotLinearVelocityPlanned
        sngBotLinearAccelerationTime = sngBotLinearVelocity / sngBotLinearAcceleration
        sngBotLinearAccelerationDistance = ftnCmToMapUnits(sngBotLinearAcceleration * sngBotLinearAccelerationTime * sngBotLinearAccelerationTime * 0.5)

        ' A second set of ramp values, with the velocity capped at 30 and the same ramp formulas.
        sngBotLinearVelocityXY = Math.Min(sngBotLinearVelocity, 30)
        sngBotLinearAccelerationTimeXY = sngBotLinearVelocityXY / sngBotLinearAcceleration
        sngBotLinearAccelerationDistanceXY = ftnCmToMapUnits(sngBotLinearAcceleration * sngBotLinearAccelerationTimeXY * sngBotLinearAccelerationTimeXY * 0.5)

        ' The angular ramp stays in the units given for angular speed and gets no map-unit
        ' conversion.
        sngBotAngularAccelerationTime = sngBotAngularVelocity / sngBotAngularAcceleration
        sngBotAngularAccelerationDistance = sngBotAngularAcceleration * sngBotAngularAccelerationTime * sngBotAngularAccelerationTime * 0.5
    End Sub

    ''' <summary>
    ''' Clamps the box in place to the index range of byteNavigationMap on each axis.
    ''' </summary>
    Public Sub subCheckMapArrayLimits(ByRef intX_Min As Short, ByRef intX_Max As Short, ByRef intY_Min As Short, ByRef intY_Max As Short)
        If intX_Min < 0 Then intX_Min = 0
        If intX_Max > UBound(byteNavigationMap, 1) Then intX_Max = UBound(byteNavigationMap, 1)
        If intY_Min < 0 Then intY_Min = 0
        If intY_Max > UBound(byteNavigationMap, 2) Then intY_Max = UBound(byteNavigationMap, 2)
    End Sub

    ''' <summary>
    ''' Moves an out-of-range point to the nearest edge: (-3, 900) with upper bounds of 499 becomes
    ''' (0, 499).
    ''' </summary>
    Public Sub subCheckMapArrayLimits(ByRef intX As Short, ByRef intY As Short)
        If intY < 0 Then intY = 0
        If intY >= UBound(byteNavigationMap, 2) Then intY = UBound(byteNavigationMap, 2)
        If intX < 0 Then intX = 0
        If intX >= UBound(byteNavigationMap, 1) Then intX = UBound(byteNavigationMap, 1)
    End Sub

    ''' <summary>
    ''' Clamps a coordinate the same way and returns the adjusted copy. The projection functions
    ''' pass their results through it so the results index the map.
    ''' </summary>
    Public Function ftnCheckMapArrayLimits(ByVal tmcMapCoordinate As typeMapCoordinate) As typeMapCoordinate
        With tmcMapCoordinate
            If .Y < 0 Then .Y = 0
            If .Y >= UBound(byteNavigationMap, 2) Then .Y = UBound(byteNavigationMap, 2)
            If .X < 0 Then .X = 0
            If .X >= UBound(byteNavigationMap, 1) Then .X = UBound(byteNavigationMap, 1)
            Return tmcMapCoordinate
        End With
    End Function

    Public Function ftnGetLocalIPAddress() As String
        ' With errors resumed, any failure to resolve the host leaves the result as Nothing.
        ' Otherwise the result is the first address listed for the host name.
        On Error Resume Next
        Dim hostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
        Return hostEntry.AddressList.GetValue(0).ToString
    End Function

    Public Function ftnAnglesWithinUncertainty(ByVal intAngle1 As Short, ByVal intAngle2 As Short, ByVal intMaxDifference As Short) As Boolean
        Try
            ' Tests the difference under both wraps, so angles on either side of 0 or 180 still
            ' match. For example, 350 and 10 with a limit of 25 give 340, which wraps to -20 and
            ' is within the limit. An exception is logged and the function returns False.
            If Math.Abs(ftnConvertTo180(ftnConvertTo360(intAngle1) - ftnConvertTo360(intAngle2))) <= intMaxDifference Then
                Return True
            ElseIf Math.Abs(ftnConvertTo180(ftnConvertTo180(intAngle1) - ftnConvertTo180(intAngle2))) <= intMaxDifference Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnAnglesWithinUncertainty")
        End Try
    End Function

    Public Function ftnAnglesWithinUncertainty(ByVal sngAngle1 As Single, ByVal sngAngle2 As Single, ByVal sngMaxDifference As Single) As Boolean
        Try
            ' This overload rounds the angles to whole degrees with CShort before comparing them.
            If Math.Abs(ftnConvertTo180(ftnConvertTo360(CShort(sngAngle1)) - ftnConvertTo360(CShort(sngAngle2)))) <= sngMaxDifference Then
                Return True
            ElseIf Math.Abs(ftnConvertTo180(CShort(ftnConvertTo180(sngAngle1)) - ftnConvertTo180(CShort(sngAngle2)))) <= sngMaxDifference Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnAnglesWithinUncertainty")
        End Try
    End Function

    ''' <summary>
    ''' True only when the heading is strictly between -90 and 90 after wrapping, so exactly 90 and
    ''' 270 do not count as pointing right.
    ''' </summary>
    Public Function ftnOrientationPointsRight(ByVal intAngle As Short) As Boolean
        intAngle = ftnConvertTo360(intAngle)
        Return (intAngle < 90 Or intAngle > 270)
    End Function

    Public Function ftnOrientationPointsRight(ByVal sngAngle As Single) As Boolean
        sngAngle = ftnConvertTo360(sngAngle)
        Return (sngAngle < 90 Or sngAngle > 270)
    End Function

    ''' <summary>
    ''' True for headings in (0, 180], the half-plane toward lower Y, since 90 is up in
    ''' ftnP1ToP2Angle's convention.
    ''' </summary>
    Public Function ftnOrientationPointsUp(ByVal sngAngle As Single) As Boolean
        sngAngle = ftnConvertTo180(sngAngle)
        Return (sngAngle > 0)
    End Function

    Public Function ftnP1ToP2Angle(ByVal tmoP1 As typeMapOffset, ByVal tmcP2 As typeMapCoordinate) As Single
        ' The bearing below, from a point that lies between cells.
        Return ftnConvertTo360(ftnRadianToDegree(Math.Atan2(tmoP1.Y - tmcP2.Y, tmcP2.X - tmoP1.X)) + 0.01)
    End Function

    ''' <summary>
    ''' Bearing from P1 to P2: 0 is right, 90 is up (lower Y), 180 is left and 270 is down, each
    ''' with 0.01 added. For example, P2 directly below P1 gives 90, then 360 - 90 = 270, then
    ''' 270.01. Identical points take the equal-X branch and give 90.01.
    ''' </summary>
    Public Function ftnP1ToP2Angle(ByVal tmcP1 As typeMapCoordinate, ByVal tmcP2 As typeMapCoordinate) As Single
        Try
            If tmcP1.X = tmcP2.X Then
                ftnP1ToP2Angle = CSng(90)
            Else
                ftnP1ToP2Angle = ftnRadianToDegree(Math.Atan(Math.Abs((tmcP1.Y - tmcP2.Y) / (tmcP1.X - tmcP2.X))))
            End If
            If tmcP1.X > tmcP2.X Then ftnP1ToP2Angle = 180 - ftnP1ToP2Angle
            If tmcP1.Y < tmcP2.Y Then ftnP1ToP2Angle = 360 - ftnP1ToP2Angle
            ftnP1ToP2Angle = ftnConvertTo360(ftnP1ToP2Angle + 0.01)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnP1ToP2Angle")
        End Try
    End Function

    ''' <summary>
    ''' Signed turn from the current heading to the bearing, wrapped to -180 to 180, with positive
    ''' meaning counterclockwise. A heading of 350 and a bearing of 10.01 give -339.99, which wraps
    ''' to 20.01. When the target is the current cell, the function aims at the cell that
    ''' ftnLowestValueNeighbor returns instead.
    ''' </summary>
    Public Function ftnTurnAngle(ByVal tbpCurrentPose As typeBotPose, ByVal tmcNextLocation As typeMapCoordinate) As Single
        Try
            If tbpCurrentPose.Location.X = tmcNextLocation.X And tbpCurrentPose.Location.Y = tmcNextLocation.Y Then
                ftnTurnAngle = ftnP1ToP2Angle(tbpCurrentPose.Location, ftnLowestValueNeighbor(tbpCurrentPose.Location)) - tbpCurrentPose.Orientation
            Else
                ftnTurnAngle = ftnP1ToP2Angle(tbpCurrentPose.Location, tmcNextLocation) - tbpCurrentPose.Orientation
            End If
            ftnTurnAngle = ftnConvertTo180(ftnTurnAngle)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnTurnAngle")
        End Try
    End Function

    ''' <summary>
    ''' Signed turn from the estimated heading toward the target pose's location, in -180 to 180.
    ''' </summary>
    Public Function ftnTurnAngleV2(ByVal tbpEstimatedPose As typeBotPose, ByVal tbpTargetPose As typeBotPose) As Single
        Return ftnConvertTo180(ftnP1ToP2Angle(tbpEstimatedPose.Location, tbpTargetPose.Location) - tbpEstimatedPose.Orientation)
    End Function

    ''' <summary>
    ''' The difference is wrapped, so 10 - 350 = -340 becomes 20.
    ''' </summary>
    Public Function ftnAngleDifference(ByVal intAngle1 As Short, ByVal intAngle2 As Short) As Short
        ftnAngleDifference = intAngle1 - intAngle2
        Return ftnConvertTo180(ftnAngleDifference)
    End Function

    Public Function ftnAngleDifference(ByVal sngAngle1 As Single, ByVal sngAngle2 As Single) As Single
        ftnAngleDifference = sngAngle1 - sngAngle2
        Return ftnConvertTo180(ftnAngleDifference)
    End Function

    Public Function ftnDegreeToRadian(ByVal sngDegress As Single) As Single
        ' 0.017453 is π/180 rounded, and 57.29578 below is 180/π.
        Return (sngDegress * 0.017453)
    End Function

    Public Function ftnRadianToDegree(ByVal sngDegress As Single) As Single
        Return CSng(sngDegress * 57.29578)
    End Function

    ''' <summary>
    ''' Converts the map-unit distance to cells and steps from the start along the angle, using the
    ''' lookup tables at a tenth of a degree. Y is subtracted because rows grow downward. For
    ''' example, a grid of 2, an angle of 90 and a distance of 10 move the point 5 cells up. On an
    ''' exception the start is returned unchanged.
    ''' </summary>
    Public Function ftnLocationFromLocation(ByVal tmcStartingLocation As typeMapCoordinate, ByVal sngAngle As Single, ByVal sngDistance As Single) As typeMapCoordinate
        Try
            sngDistance /= sngGridSize
            ftnLocationFromLocation = tmcStartingLocation
            With ftnLocationFromLocation
                Dim shtAngle As Short = ftnConvertTo360(sngAngle) * 10
                .X += sngDistance * sngCoSineLookupTable(shtAngle)
                .Y += sngDistance * -sngSineLookupTable(shtAngle)
                Return ftnCheckMapArrayLimits(ftnLocationFromLocation)
            End With
        Catch ex As Exception
            ftnLocationFromLocation = tmcStartingLocation
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocationFromLocation")
            frmDebug.subWriteLogs(Color.Green, " tmcStartingLocation =  " & tmcStartingLocation.X & ",  " & tmcStartingLocation.Y)
            frmDebug.subWriteLogs(Color.Green, " sngDistance = " & sngDistance)
            frmDebug.subWriteLogs(Color.Green, " sngAngle = " & sngAngle)
        End Try
    End Function

    ''' <summary>
    ''' The offset is in map units: X runs along the heading and Y runs 90° counterclockwise from
    ''' it. The offset is rotated by the heading, scaled to cells and floored with Int. For example,
    ''' a heading of 90, an offset of (10,0) and a grid of 2 leave X unchanged and lower Y by 5.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPose(ByVal tbpEstimatedPose As typeBotPose, ByVal tmcRelativeOffset As typeMapCoordinate) As typeMapCoordinate
        Try
            Dim shtCoefficientIndex As Short = ftnConvertTo360(tbpEstimatedPose.Orientation) * 10
            Dim sngXUnitHypotenuse As Single = sngCoSineLookupTable(shtCoefficientIndex) / sngGridSize
            Dim sngYUnitHypotenuse As Single = sngSineLookupTable(shtCoefficientIndex) / sngGridSize
            ftnLocationFromEstimatedPose.X = tbpEstimatedPose.Location.X + Int(tmcRelativeOffset.X * sngXUnitHypotenuse - tmcRelativeOffset.Y * sngYUnitHypotenuse)
            ftnLocationFromEstimatedPose.Y = tbpEstimatedPose.Location.Y - Int(tmcRelativeOffset.Y * sngXUnitHypotenuse + tmcRelativeOffset.X * sngYUnitHypotenuse)
            Return ftnCheckMapArrayLimits(ftnLocationFromEstimatedPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocationFromEstimatedPose")
        End Try
    End Function

    ''' <summary>
    ''' The vector's angle is measured from the heading, and its range is converted from map units
    ''' to cells before stepping.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPose(ByVal tbpEstimatedPose As typeBotPose, ByVal trvRangeVector As typeRangeVector) As typeMapCoordinate
        Try
            Dim sngDistance As Single = trvRangeVector.sngRange / sngGridSize
            Dim shtAngle As Short = ftnConvertTo360(tbpEstimatedPose.Orientation + trvRangeVector.sngAngle) * 10
            ftnLocationFromEstimatedPose = tbpEstimatedPose.Location
            With ftnLocationFromEstimatedPose
                .X += sngDistance * sngCoSineLookupTable(shtAngle)
                .Y += sngDistance * -sngSineLookupTable(shtAngle)
            End With
            Return ftnCheckMapArrayLimits(ftnLocationFromEstimatedPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocationFromEstimatedPose")
        End Try
    End Function

    ''' <summary>
    ''' This overload uses sngDistance as a cell count, unlike the range-vector overload, which
    ''' divides by sngGridSize.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPose(ByVal tbpEstimatedPose As typeBotPose, ByVal sngRelativeAngle As Single, ByVal sngDistance As Single) As typeMapCoordinate
        Try
            Dim shtAngle As Short = ftnConvertTo360(tbpEstimatedPose.Orientation + sngRelativeAngle) * 10
            ftnLocationFromEstimatedPose = tbpEstimatedPose.Location
            With ftnLocationFromEstimatedPose
                .X += sngDistance * sngCoSineLookupTable(shtAngle)
                .Y += sngDistance * -sngSineLookupTable(shtAngle)
            End With
            Return ftnCheckMapArrayLimits(ftnLocationFromEstimatedPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocationFromEstimatedPose")
        End Try
    End Function

    Public Function ftnMapLocationsEqual(ByVal tmcLocation1 As typeMapCoordinate, ByVal tmcLocation2 As typeMapCoordinate) As Boolean
        If tmcLocation1.X = tmcLocation2.X And tmcLocation1.Y = tmcLocation2.Y Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Orientations are compared without wrapping, so 0 and 360 count as different.
    ''' </summary>
    Public Function ftnPosesEqual(ByVal tbpPose1 As typeBotPose, ByVal tbpPose2 As typeBotPose) As Boolean
        Return ftnMapLocationsEqual(tbpPose1.Location, tbpPose2.Location) And tbpPose1.Orientation = tbpPose2.Orientation
    End Function

    Public Function ftnLocationOnMapEdge(ByVal tmcLocation As typeMapCoordinate) As Boolean
        ' True on the outermost row or column, or beyond them.
        Return tmcLocation.X <= 0 Or tmcLocation.Y <= 0 Or tmcLocation.X >= intMapWidth - 1 Or tmcLocation.Y >= intMapHeight - 1
    End Function

    Public Function ftnConvertToPose(ByVal tmcLocation As typeMapCoordinate, ByVal intOrientation As Integer) As typeBotPose
        ftnConvertToPose.Location = tmcLocation
        ftnConvertToPose.Orientation = ftnConvertTo360(CShort(intOrientation))
    End Function

    Public Function ftnConvertToTMC(ByVal intX As Short, ByVal intY As Short) As typeMapCoordinate
        With ftnConvertToTMC
            .X = intX
            .Y = intY
        End With
    End Function

    Public Function ftnConvertToTMC(ByVal intX As Integer, ByVal intY As Integer) As typeMapCoordinate
        With ftnConvertToTMC
            .X = intX
            .Y = intY
        End With
    End Function

    Public Function ftnGreyToColor(ByVal byteIntensity As Byte) As Color
        ' RGB packs the same intensity into all three channels, giving an OLE grey that FromOle
        ' converts to a Color.
        Return ColorTranslator.FromOle(RGB(byteIntensity, byteIntensity, byteIntensity))
    End Function

    ''' <summary>
    ''' Combines the pose's uncertainty into one number: the location uncertainty sum in inches,
    ''' times the orientation uncertainty, times the grid size. With an inch map, a grid of 2, a
    ''' location uncertainty of (5,5) and 10° this gives 10 × 10 × 2 = 200. With errors resumed, a
    ''' failure returns 0.
    ''' </summary>
    Public Function ftnPoseUncertaintyFactor(ByVal tbpPose As typeBotPose) As Integer
        On Error Resume Next
        If Int(sngGridSize) = sngGridSize Then
            Return (ftnMapUnitsToInches(tbpPose.LocationUncertainty.X + tbpPose.LocationUncertainty.Y) * tbpPose.OrientationUncertainty * Int(sngGridSize))
        Else
            Return ftnMapUnitsToInches(CShort(tbpPose.LocationUncertainty.X + tbpPose.LocationUncertainty.Y) * tbpPose.OrientationUncertainty) * sngGridSize
        End If
    End Function

    ''' <summary>
    ''' Sets floors of 10 degrees and of ten inches in cells; an inch map with a grid of 2 gives a
    ''' floor of 5 cells. An exception is logged and the default pose is returned.
    ''' </summary>
    Public Function ftnMinPoseUncertainty(ByVal tbpPoseIn As typeBotPose) As typeBotPose
        Try
            ftnMinPoseUncertainty = tbpPoseIn
            If tbpPoseIn.OrientationUncertainty < 10I Then ftnMinPoseUncertainty.OrientationUncertainty = 10I
            Dim shtCheckDistance As Short = sngTenInches \ sngGridSize
            If tbpPoseIn.LocationUncertainty.Y < shtCheckDistance Then ftnMinPoseUncertainty.LocationUncertainty.Y = shtCheckDistance
            If tbpPoseIn.LocationUncertainty.X < shtCheckDistance Then ftnMinPoseUncertainty.LocationUncertainty.X = shtCheckDistance
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnMinPoseUncertainty")
        End Try
    End Function

    ''' <summary>
    ''' Turns a slant range into a horizontal range by Pythagoras using the landmark's height, so 50
    ''' and 30 give 40. A height of 0 returns the range unchanged.
    ''' </summary>
    Public Function ftnRangeCorrectForHeight(ByVal tlmLandMark As typeLandMark, ByVal tirLandMark As typeImageRecognized) As Single
        On Error Resume Next
        ftnRangeCorrectForHeight = tirLandMark.Range
        If tlmLandMark.intLandMarkHeight <> 0 Then
            Return Math.Sqrt(tirLandMark.Range * tirLandMark.Range - tlmLandMark.intLandMarkHeight * tlmLandMark.intLandMarkHeight)
        End If
    End Function

    ''' <summary>
    ''' Folds a new pose estimate into a running average. The caller resets intPosesAveraged to 0 to
    ''' start a new average; the first call then seeds the module's running location from
    ''' tbpAveragePose. Location, orientation and both uncertainties are each averaged with the same
    ''' weights, and the result then passes through ftnMinPoseUncertainty.
    ''' </summary>
    Public Function ftnFindAvgPose(ByVal tbpAveragePose As typeBotPose, ByVal tbpNewEstimatedPose As typeBotPose, ByRef intPosesAveraged As Short) As typeBotPose
        Try
            ' The ratio of the average's uncertainty to the new pose's, capped at 1, so a new pose
            ' that is less certain than the average counts for less.
            Dim sngAccuracy As Single = (tbpAveragePose.LocationUncertainty.X + tbpAveragePose.LocationUncertainty.Y) / (tbpNewEstimatedPose.LocationUncertainty.X + tbpNewEstimatedPose.LocationUncertainty.Y)
            If sngAccuracy > 1 Then sngAccuracy = 1
            intPosesAveraged += 1
            If intPosesAveraged = 1 Then
                dblAvgPoseX = tbpAveragePose.Location.X
                dblAvgPoseY = tbpAveragePose.Location.Y
            End If
            ' The old and new weights sum to intPosesAveraged + 1. After the first pose, with an
            ' accuracy of 0.5, the old pose weighs 1.5 and the new one 0.5, and dividing by 2
            ' gives a 75/25 mix.
            Dim sngTotalWeight As Single = 1 + intPosesAveraged - sngAccuracy
            dblAvgPoseX = (dblAvgPoseX * sngTotalWeight + tbpNewEstimatedPose.Location.X * sngAccuracy) / (intPosesAveraged + 1)
            dblAvgPoseY = (dblAvgPoseY * sngTotalWeight + tbpNewEstimatedPose.Location.Y * sngAccuracy) / (intPosesAveraged + 1)
            ftnFindAvgPose.Location.X = Math.Round(dblAvgPoseX)
            ftnFindAvgPose.Location.Y = Math.Round(dblAvgPoseY)
            ftnFindAvgPose.Location = ftnCheckMapArrayLimits(ftnFindAvgPose.Location)
            ' If the averaged cell lies in a wall, the previous average location is kept instead.
            If ftnInWall(ftnFindAvgPose.Location) Then ftnFindAvgPose.Location = tbpAveragePose.Location
            tbpAveragePose.Orientation = ftnConvertTo360(tbpAveragePose.Orientation)
            tbpNewEstimatedPose.Orientation = ftnConvertTo360(tbpNewEstimatedPose.Orientation)
            ' A heading pointing right is averaged in -180 to 180 so that 350 and 10 meet near 0
            ' rather than 180; other headings are averaged in 0 to 360.
            If ftnOrientationPointsRight(tbpAveragePose.Orientation) Then
                ftnFindAvgPose.Orientation = ftnConvertTo360((ftnConvertTo180(tbpAveragePose.Orientation) * sngTotalWeight + ftnConvertTo180(tbpNewEstimatedPose.Orientation) * sngAccuracy) / (intPosesAveraged + 1))
            Else
                ftnFindAvgPose.Orientation = ftnConvertTo360((tbpAveragePose.Orientation * sngTotalWeight + ftnConvertTo360(tbpNewEstimatedPose.Orientation) * sngAccuracy) / (intPosesAveraged + 1))
            End If
            ftnFindAvgPose.OrientationUncertainty = ftnConvertTo360((tbpAveragePose.OrientationUncertainty * sngTotalWeight + tbpNewEstimatedPose.OrientationUncertainty * sngAccuracy) / (intPosesAveraged + 1))
            ftnFindAvgPose.LocationUncertainty.X = (tbpAveragePose.LocationUncertainty.X * sngTotalWeight + tbpNewEstimatedPose.LocationUncertainty.X * sngAccuracy) / (intPosesAveraged + 1)
            ftnFindAvgPose.LocationUncertainty.Y = (tbpAveragePose.LocationUncertainty.Y * sngTotalWeight + tbpNewEstimatedPose.LocationUncertainty.Y * sngAccuracy) / (intPosesAveraged + 1)
            Return ftnMinPoseUncertainty(ftnFindAvgPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnFindAvgPose")
        End Try
    End Function

    Public Function ftnIsValidIP(ByVal addr As String) As Boolean
        On Error Resume Next
        ' The pattern accepts four dot-separated decimals from 0 to 255 without leading zeros,
        ' with the first octet from 1 to 255.
        Dim strPattern As String = "^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}$"
        Dim objRegex As New System.Text.RegularExpressions.Regex(strPattern)
        Dim valid As Boolean = False
        ' An empty string returns False without logging; any other mismatch is logged.
        If addr = "" Then
            valid = False
        Else
            valid = objRegex.IsMatch(addr)
            If Not valid Then frmDebug.subWriteLogs(Color.Green, " EXCEPTION in invalid IP address")
        End If
        Return valid
    End Function

    Public Function ftnVisualRecognizerEnabled() As Boolean
        ' True when any one of the recognizer flags is set.
        Return boolEnableBotRCC Or boolEnableLocalRCC Or boolEnableLocalRR Or boolEnableGotAGlyph Or boolEnableAVM
    End Function

    ''' <summary>
    ''' Returns the heading window orientation ± uncertainty. A heading that points right uses -180
    ''' to 180, so 10 ± 30 gives -20 to 40; other headings use 0 to 360, so 180 ± 30 gives 150 to
    ''' 210.
    ''' </summary>
    Public Sub subFindStartEndAngles(ByVal tbpEstimatedPose As typeBotPose, ByRef intStartAngle As Short, ByRef intEndAngle As Short)
        Try
            If ftnOrientationPointsRight(tbpEstimatedPose.Orientation) Then
                intStartAngle = ftnConvertTo180((tbpEstimatedPose.Orientation - tbpEstimatedPose.OrientationUncertainty))
                intEndAngle = ftnConvertTo180((tbpEstimatedPose.Orientation + tbpEstimatedPose.OrientationUncertainty))
            Else
                intStartAngle = ftnConvertTo360((tbpEstimatedPose.Orientation - tbpEstimatedPose.OrientationUncertainty))
                intEndAngle = ftnConvertTo360((tbpEstimatedPose.Orientation + tbpEstimatedPose.OrientationUncertainty))
            End If
            ' Lowers the start by 360 when it lies above the end by less than the uncertainty, so
            ' the window can be counted upward from start to end.
            If intStartAngle > intEndAngle And (intStartAngle - intEndAngle + 1) < tbpEstimatedPose.OrientationUncertainty Then intStartAngle -= 360
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subFindStartEndAngles")
        End Try
    End Sub

    ''' <summary>
    ''' From another thread, marshals itself to the window's thread, then sleeps 50 ms after
    ''' returning. On the window's thread it loops while boolPause is set and boolStop is not,
    ''' showing PAUSED and pumping messages every 250 ms, then clears the status text.
    ''' </summary>
    Public Sub subCheckForPause()
        On Error Resume Next
        If frmTorreRioTop.InvokeRequired And Not boolShutDown Then
            Dim d As New DelegateSubMainThread(AddressOf subCheckForPause)
            frmTorreRioTop.Invoke(d)
            Threading.Thread.Sleep(50)
        Else
            While boolPause And Not boolStop
                strStatusDriving = " PAUSED"
                frmTorreRioTop.subUpdateStatusLine()
                subDoEventsIfMainThread()
                Threading.Thread.Sleep(250)
            End While
            strStatusDriving = " "
        End If
    End Sub

    ''' <summary>
    ''' Sets up a Bresenham trace and returns the first cell after the start. From (0,0) to (5,2):
    ''' dx = 5, dy = 2, Err = 3 and e2 = 6, which steps X only, giving (1,0) and leaving Err at 1.
    ''' On an exception the start cell is returned.
    ''' </summary>
    Public Function ftnFirstPointOnLine(ByVal tmcStartingPoint As typeMapCoordinate, ByVal tmcEndPoint As typeMapCoordinate) As typeMapCoordinate
        Try
            ftnFirstPointOnLine = tmcStartingPoint
            dx = Math.Abs(tmcEndPoint.X - tmcStartingPoint.X)
            dy = Math.Abs(tmcEndPoint.Y - tmcStartingPoint.Y)

            If tmcStartingPoint.X < tmcEndPoint.X Then sx = 1 Else sx = -1
            If tmcStartingPoint.Y < tmcEndPoint.Y Then sy = 1 Else sy = -1

            Err = dx - dy
            e2 = 2 * Err
            If e2 > -dy Then
                Err -= dy
                ftnFirstPointOnLine.X += sx
            End If
            If e2 < dx Then
                Err += dx
                ftnFirstPointOnLine.Y += sy
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnFirstPointOnLine")
        End Try
    End Function

    Public Function ftnFirstPointOnLine(ByVal intStartX As Integer, ByVal intStartY As Integer, ByVal intEndX As Integer, ByVal intEndY As Integer) As typeMapCoordinate
        Return ftnFirstPointOnLine(ftnConvertToTMC(intStartX, intStartY), ftnConvertToTMC(intEndX, intEndY))
    End Function

    ''' <summary>
    ''' Takes one more Bresenham step from the module state. Continuing the example, e2 = 2 steps
    ''' both X and Y, giving (2,1). The caller must detect when the end is reached.
    ''' </summary>
    Public Function ftnNextPointOnLine(ByVal tmcStartingPoint As typeMapCoordinate, Optional ByVal tmcEndPoint As typeMapCoordinate = Nothing) As typeMapCoordinate
        Try
            ftnNextPointOnLine = tmcStartingPoint
            e2 = 2 * Err
            If e2 > -dy Then
                Err -= dy
                ftnNextPointOnLine.X += sx
            End If
            If e2 < dx Then
                Err += dx
                ftnNextPointOnLine.Y += sy
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnNextPointOnLine")
        End Try
    End Function

    ''' <summary>
    ''' Scores how well a range vector fits the map. In the end-point model the score is the
    ''' distance-from-wall value at the vector's end. Otherwise the function traces from the origin
    ''' toward the end, stopping at the first cell occupied in the best particle's map. On a hit,
    ''' the score is the gap between the hit distance and the measured range, capped at 1.5 sigma;
    ''' with no hit, the end-point value stands.
    ''' </summary>
    Public Function ftnRangeVectorVsWallError(ByVal tmcVectorOrigin As typeMapCoordinate, ByVal trvVector As typeRangeVector, ByVal boolEndPointModel As Boolean, ByRef boolGreySpace As Boolean) As Short
        Dim tmcDestination, tmcCheckLocation As typeMapCoordinate
        Try
            tmcCheckLocation = ftnLocationFromLocation(tmcVectorOrigin, trvVector.sngAngle, trvVector.sngRange)
            boolGreySpace = ftnGreySpace(tmcCheckLocation)
            ftnRangeVectorVsWallError = byteDistanceFromWallArray(tmcCheckLocation.X, tmcCheckLocation.Y)
            If Not boolEndPointModel Then
                tmcDestination = tmcCheckLocation
                tmcCheckLocation = ftnFirstPointOnLine(tmcVectorOrigin, tmcDestination)
                While Not ftnMapLocationsEqual(tmcCheckLocation, tmcDestination) And Not boolOccupiedCell(intBestParticle, tmcCheckLocation.X, tmcCheckLocation.Y)
                    tmcCheckLocation = ftnNextPointOnLine(tmcCheckLocation, tmcDestination)
                    tmcCheckLocation = ftnCheckMapArrayLimits(tmcCheckLocation)
                End While
                If boolOccupiedCell(intBestParticle, tmcCheckLocation.X, tmcCheckLocation.Y) Then
                    ftnRangeVectorVsWallError = Math.Min(Math.Round(Math.Abs(ftnDistanceBetweenLocations(tmcVectorOrigin, tmcCheckLocation) - trvVector.sngRange)), sngOneDotFiveSigma)
                End If
            End If
        Catch ex As Exception
            ' Any exception scores the vector at the cap of 1.5 sigma.
            ftnRangeVectorVsWallError = sngOneDotFiveSigma
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnRangeVectorVsWallError")
            frmDebug.subWriteLogs(Color.Green, " tmcVectorOrigin =  " & tmcVectorOrigin.X & ",  " & tmcVectorOrigin.Y)
            frmDebug.subWriteLogs(Color.Green, " trvVector = " & trvVector.sngRange & " at " & trvVector.sngAngle & " degrees")
            frmDebug.subWriteLogs(Color.Green, " tmcDestination =  " & tmcDestination.X & ",  " & tmcDestination.Y)
            frmDebug.subWriteLogs(Color.Green, " tmcCheckLocation =  " & tmcCheckLocation.X & ",  " & tmcCheckLocation.Y)
        End Try
    End Function

    ''' <summary>
    ''' Splits the target into a forward part X and a lateral part Y relative to the heading, and
    ''' sets the target orientation through the ByRef argument. A distance of 10 at a turn of 30
    ''' gives X = 8.66 and Y = 5, and the heading turns by 30. A turn of 150 makes X negative, so
    ''' Atan gives -30, facing the bot's back toward the target.
    ''' </summary>
    Public Function ftnFindXY_Parameters(ByVal tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As typeMapCoordinate
        Try
            Dim sngDistanceBetween As Single = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
            Dim sngTurnAngle As Single = ftnTurnAngle(tbpEstimatedPose, tbpTargetPose.Location)
            Dim sngTurnAngleRadians As Single = ftnDegreeToRadian(sngTurnAngle)
            ftnFindXY_Parameters.Y = Math.Abs(sngDistanceBetween * Math.Sin(sngTurnAngleRadians))
            ftnFindXY_Parameters.X = Math.Abs(sngDistanceBetween * Math.Cos(sngTurnAngleRadians))
            If sngTurnAngleRadians < 0 Then ftnFindXY_Parameters.Y = -ftnFindXY_Parameters.Y
            If Math.Abs(sngTurnAngle) > 90 Then ftnFindXY_Parameters.X = -ftnFindXY_Parameters.X
            If ftnFindXY_Parameters.X = 0 Then
                tbpTargetPose.Orientation = Math.Round(ftnConvertTo360(tbpEstimatedPose.Orientation + 90))
            Else
                tbpTargetPose.Orientation = Math.Round(ftnConvertTo360(tbpEstimatedPose.Orientation + ftnRadianToDegree(Math.Atan(ftnFindXY_Parameters.Y / ftnFindXY_Parameters.X))))
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnFindXY_Parameters")
        End Try
    End Function

    ''' <summary>
    ''' The commanded distance is negative when the turn exceeds 160 degrees either way, meaning the
    ''' bot drives backward instead of turning. The turn is rounded to a whole-degree Short first.
    ''' </summary>
    Public Function ftnDistanceCommanded(ByVal tbpStartingPose As typeBotPose, ByVal tbpTargetPose As typeBotPose) As Single
        ftnDistanceCommanded = ftnDistanceBetweenLocations(tbpStartingPose.Location, tbpTargetPose.Location)
        Dim sngTurnAngle As Short = ftnTurnAngle(tbpStartingPose, tbpTargetPose.Location)
        Dim boolReverse As Boolean = Math.Abs(sngTurnAngle) > 160
        If boolReverse Then ftnDistanceCommanded = -ftnDistanceCommanded
    End Function

    ''' <summary>
    ''' Pumps messages on the window's thread only. Another thread's frmTorreRioTop is its own
    ''' hidden copy, which never needs Invoke, so that test cannot tell the threads apart.
    ''' </summary>
    Public Sub subDoEventsIfMainThread()
        If Threading.Thread.CurrentThread.Name = "threadTorreRioTop" Then Application.DoEvents()
    End Sub

    ''' <summary>
    ''' From another thread, asks the window's thread to pump through Invoke, then sleeps 50 ms; on
    ''' the window's thread it pumps directly. Errors are ignored.
    ''' </summary>
    Public Sub subDoEventsOnMainThread()
        On Error Resume Next
        If frmTorreRioTop.InvokeRequired And Not boolShutDown Then
            Dim d As New DelegateSubMainThread(AddressOf subDoEventsOnMainThread)
            frmTorreRioTop.Invoke(d)
            Threading.Thread.Sleep(50)
        Else
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Spreads 128 scan vectors evenly: index 0 is at 29.25 degrees, index 64 at 0 and index 127 at
    ''' about -28.79, in steps of 29.25/64.
    ''' </summary>
    Public Sub subCalculateKinectBeamAngles()
        Dim sngKinectAngleIncrement As Single = 29.25 / 64
        Dim shtIndex As Short
        For shtIndex = 0 To 127
            trvScanVectors(shtIndex).sngAngle = 29.25 - sngKinectAngleIncrement * shtIndex
        Next
    End Sub

    ''' <summary>
    ''' Reads the angles that subCalculateKinectBeamAngles sets, so that routine must run first.
    ''' Each coefficient is sngKinectCalibrate/10, raised linearly with the beam's distance from
    ''' centre: with a calibration of 10 and an adjustment of 0.1, the centre beam gets 1 and a beam
    ''' at 29.25 degrees gets 1.1.
    ''' </summary>
    Public Sub subCalculateKinectCoefficients()
        Dim sngKinectCalibrateCM As Single = sngKinectCalibrate / 10
        Dim sngKinectCurveAdjustLocal As Single = sngKinectCurveAdjust / 29.25
        Dim shtIndex As Short
        For shtIndex = 0 To 127
            sngKinectCalCoefficients(shtIndex) = sngKinectCalibrateCM * (1 + sngKinectCurveAdjustLocal * Math.Abs(trvScanVectors(shtIndex).sngAngle))
        Next
    End Sub

End Module
End Namespace
