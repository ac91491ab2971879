Namespace TorreRio
''' <summary>
''' Updates the pose from the drive base's odometry after a move, keeping the last reading in
''' tmcStartingOdometry as the baseline for the next.
''' </summary>
Public Module modLocalizeOdometry

    'Date: February 1, 2011
    'Requirement from Design Specification: GB-3
    Public Function ftnLocalizeUsingOdometry(ByVal tbpEstimatedPose As typeBotPose, ByRef tbpStartingPose As typeBotPose) As typeBotPose

        'OBJECTIVE: Set bot pose X,Y as close as possible to distance traveled.
        Dim tbpReturnPose As typeBotPose = tbpEstimatedPose

        ' Only a forward move changes the location. Any other move just stores the current reading
        ' as the new baseline, so its travel is never added later.
        Try
            'THIS PASSES IN THE CURRENT ESTIMATE AND UPDATES THAT ESTIMATE USING ODOMETRY
            If strTypeOfMove = "Fwd" Then

                Dim boolValidLocation As Boolean = True
                Dim tmcGlobalToRobot As typeMapCoordinate
                Dim trvRangeVektor As typeRangeVector
                Dim sngTotalDisatanceTraveled, sngDesiredDistanceTraveled As Single

                'BUILD A RANGE VECTOR BASED ON BOT'S PREVIOUS ESTIMATED ORIENTIENT AND ODOMETERY DISTANCES
                tmcGlobalToRobot = ftnGetOdometry_ER1(tbpEstimatedPose, tbpStartingPose)
                ' A failed reading comes back as 9999, 9999; keep the estimate and the baseline.
                If tmcGlobalToRobot.X = 9999 AndAlso tmcGlobalToRobot.Y = 9999 Then Return tbpReturnPose
                ' Distance in map cells between the previous reading and this one.
                trvRangeVektor.sngRange = ftnDistanceBetweenLocations(tmcStartingOdometry, tmcGlobalToRobot)
                sngDesiredDistanceTraveled = ftnDistanceCommanded(tbpStartingPose, tbpTargetPoseGlobal)
                ' The measured distance is never negative; the commanded distance supplies the
                ' sign so a backward move steps backwards.
                If sngDesiredDistanceTraveled < 0 Then
                    trvRangeVektor.sngRange = -trvRangeVektor.sngRange
                End If
                ' Heading comes from the estimate; odometry supplies only distance.
                trvRangeVektor.sngAngle = tbpEstimatedPose.Orientation

                'USE THAT VECTOR TO CREATE AN OFFSET FROM THE BOT'S STARTING POINT
                tbpReturnPose.Location = ftnLocationFromLocation(tbpStartingPose.Location, trvRangeVektor.sngAngle, trvRangeVektor.sngRange)
                tbpReturnPose.Orientation = CShort(trvRangeVektor.sngAngle)

                If boolDebugOdometry Then frmDebug.WritePose("       Raw Pose Derived From Odometry  ", tbpReturnPose)

                'ENSURE IT IS STILL WITHIN THE BOT'S ESTIMATE
                tbpReturnPose = ftnValidatePose(tbpReturnPose, tbpEstimatedPose, boolValidLocation)

                ' Advancing the baseline means the next call measures only new travel.
                tmcStartingOdometry = tmcGlobalToRobot

                If Not boolBotIsMoving Then frmDebug.WritePose(ftnElapsedTime() & "       Pose Derived From Odometry Data ", tbpReturnPose)

            Else
                'IF NOT MOVING FORWARD
                Dim tmcReading As typeMapCoordinate = ftnGetOdometry_ER1(tbpEstimatedPose, tbpStartingPose)
                If Not (tmcReading.X = 9999 AndAlso tmcReading.Y = 9999) Then tmcStartingOdometry = tmcReading
            End If

        Catch ex As Exception
            ' Only logged; the returned pose is the incoming estimate plus any update made before
            ' the failure.
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLocalizeUsingOdometry")

        End Try

        Return tbpReturnPose

    End Function
    ''' <summary>
    ''' The pose the selected bot's interface reckons from its wheel odometry ("pose" answers "OK x
    ''' y orientation"); the estimate when it gives none.
    ''' </summary>
    Public Function ftnLocalizeUsingOdometry(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose
        Dim strTokens() As String = ftnSendCommand("pose").Split(" "c)
        ftnLocalizeUsingOdometry = tbpEstimatedPose
        If UBound(strTokens) = 3 AndAlso strTokens(0) = "OK" Then
            ftnLocalizeUsingOdometry.Location.X = CShort(Val(strTokens(1)))
            ftnLocalizeUsingOdometry.Location.Y = CShort(Val(strTokens(2)))
            ftnLocalizeUsingOdometry.Orientation = ftnConvertTo360(CShort(Val(strTokens(3))))
        End If
    End Function

    'GLOBAL VARIABLES
    Public tmcStartingOdometry As typeMapCoordinate

    'Date: December 31, 2010
    'Requirement for CG-3
    Public Function ftnGetOdometry_ER1(ByVal tbpEstimatedPose As typeBotPose, ByVal tbpStartingPose As typeBotPose) As typeMapCoordinate

        ' Sends "position" up to three times while the reply contains ERROR. If an exception is
        ' thrown, the 9999, 9999 failed-read marker is returned.
        Dim tmcOdometeryPose As typeMapCoordinate
        Dim strCommandResponse As String
        Dim strTokens() As String

        'GET ODOMETRY DATA AND INITIALIZE VARIABLES
        'RETURN TWO INITIAL VARIABLES: CURRENT BOT FACING AND DISTANCE AWAY FROM INITIAL BOT POSITION

        Try

            'OBJECTIVE: Calculate today's trip for next ER1 move
            tmcOdometeryPose = tmcStartingOdometry

            'TAKE ODOMETRY READINGS
            strCommandResponse = ftnSendCommand("position")
            If InStr(strCommandResponse, "ERROR") <> 0 Then
                strCommandResponse = ftnSendCommand("position")
            End If
            If InStr(strCommandResponse, "ERROR") <> 0 Then
                strCommandResponse = ftnSendCommand("position")
            End If

            strTokens = strCommandResponse.Split(Chr(32))

            ' A usable reply has exactly three space-separated tokens, contains OK and no ERROR.
            If UBound(strTokens) = 2 And InStr(strCommandResponse, "OK") <> 0 And InStr(strCommandResponse, "ERROR") = 0 Then

                'GET EAST AND NORTH AND USE TO UPDATE ESTIMATED POSE
                tmcOdometeryPose.X = CShort(Math.Round(Val(strTokens(1)) / sngGridSize))
                tmcOdometeryPose.Y = CShort(Math.Round(Val(strTokens(2)) / sngGridSize))
                If boolDebugOdometry Then frmDebug.subWriteLogs(Color.Black, "     ---------   ftnGetOdometry_ER1  : " & CStr(tmcOdometeryPose.X) & ", " & CStr(tmcOdometeryPose.Y))

            Else
                If boolDebugOdometry Then frmDebug.subWriteLogs(Color.Red, CStr(Now) & " ftnGetOdometry_ER1 error:  " & strCommandResponse)
                ' 9999 marks a failed read.
                tmcOdometeryPose.X = 9999
                tmcOdometeryPose.Y = 9999
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetOdometry_ER1")
            tmcOdometeryPose.X = 9999
            tmcOdometeryPose.Y = 9999
        End Try

        Return tmcOdometeryPose

    End Function

End Module
End Namespace
