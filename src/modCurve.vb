' Computes the circular arc from the estimated pose to the target pose and returns it through
' ByRef arguments: radius, turn direction, centre, central angle and arc length. The centre sits
' perpendicular to the current heading, and the radius is refined until that centre is nearly
' equidistant from both locations.
Namespace TorreRio
Module modCurve

    Public Sub subDeriveCurveVariables(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef sngRadius As Single, ByRef boolClockwise As Boolean, ByRef tmcCenterOfRotation As typeMapCoordinate, ByRef sngCentralAngle As Single, ByRef sngArcLength As Single)

        ' ## Derive curve variables - the radius of the circle, the clockwise rotation to follow the curve, the center of rotation,
        '    the central angle subtending the arc and the arc length along the curve
        sngRadius = ftnDistanceBetweenLocations(tbpEstimatedPose.Location, tbpTargetPose.Location)
        ' Starts as the straight-line distance, so the first pass leaves the radius unchanged;
        ' later it holds the centre-to-target distance.
        Dim sng1stIterationRadius As Single = sngRadius
        boolClockwise = (ftnTurnAngleV2(tbpEstimatedPose, tbpTargetPose) < 0)
        Dim sngAngle As Single
        ' The centre lies 90 degrees off the heading, on the side chosen by the turn direction;
        ' 0.017453 converts degrees to radians.
        If boolClockwise Then
            sngAngle = (tbpEstimatedPose.Orientation - 90.0F) * 0.017453  ' Convert to radians
        Else
            sngAngle = (tbpEstimatedPose.Orientation + 90.0F) * 0.017453  ' Convert to radians
        End If

        ' Find  the circle centre so the result is consistent with the target pose
        Dim tmoEstimatedToCircle As typeMapOffset
        ' Each pass moves the radius 80% of the way toward the centre-to-target distance. For
        ' example, take start (0,0), heading 0, the clockwise branch and target (10,10): radius
        ' 14.14 gives a distance of 10.82, radius 11.48 gives 10.11, and radius 10.38 gives 10.01.
        ' That last gap is under 0.5, so the loop stops at 10.38. A radius over 500 or a shutdown
        ' also ends the loop.
        Do
            sngRadius += (sng1stIterationRadius - sngRadius) * 0.8
            tmoEstimatedToCircle.X = tbpEstimatedPose.Location.X                                          ' First guess
            tmoEstimatedToCircle.Y = tbpEstimatedPose.Location.Y
            tmoEstimatedToCircle.X += sngRadius * Math.Cos(sngAngle)
            tmoEstimatedToCircle.Y += sngRadius * -Math.Sin(sngAngle)
            sng1stIterationRadius = CSng(Math.Sqrt((tmoEstimatedToCircle.X - tbpTargetPose.Location.X) * (tmoEstimatedToCircle.X - tbpTargetPose.Location.X) + (tmoEstimatedToCircle.Y - tbpTargetPose.Location.Y) * (tmoEstimatedToCircle.Y - tbpTargetPose.Location.Y)))
        Loop Until sngRadius > 500 Or Math.Abs(sngRadius - sng1stIterationRadius) < 0.5 Or boolShutDown

        Dim sngP2StartAngle As Single = ftnP1ToP2Angle(tmoEstimatedToCircle, tbpEstimatedPose.Location)
        Dim sngP2TargetAngle As Single = ftnP1ToP2Angle(tmoEstimatedToCircle, tbpTargetPose.Location)
        ' The bearing difference goes through ftnConvertTo180 before Abs, so the central angle is
        ' in degrees, as the factor below assumes.
        sngCentralAngle = Math.Abs(ftnConvertTo180(sngP2StartAngle - sngP2TargetAngle))

        sngArcLength = (0.01745329 * sngRadius) * sngCentralAngle
        ' The arc length uses the unrounded centre; only the returned centre is rounded to whole
        ' map units.
        tmcCenterOfRotation.X = CInt(Math.Round(tmoEstimatedToCircle.X))
        tmcCenterOfRotation.Y = CInt(Math.Round(tmoEstimatedToCircle.Y))

        If boolDebugDR Or boolDebugPath Then
            frmDebug.subWriteShortPose("" & vbCrLf & ftnElapsedTimeS() & " subDeriveCurveVariables : tbpEstimatedPose ", tbpEstimatedPose)
            frmDebug.subWriteShortPose(ftnElapsedTimeS() & " subDeriveCurveVariables : tbpTargetPose ", tbpTargetPose)
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  boolClockwise = " & boolClockwise)
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngRadius = " & sngRadius)
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngCentralAngle = " & sngCentralAngle)
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngArcLength = " & sngArcLength)
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  tmcCenterOfRotation = " & tmcCenterOfRotation.X & ", " & tmcCenterOfRotation.Y & vbCrLf)
        End If

    End Sub

End Module
End Namespace
