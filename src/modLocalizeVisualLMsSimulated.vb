Namespace TorreRio
Module modLocalizeVisualLMsSimulated

    ''' <summary>
    ''' Each direction gets a point 180 from the estimated pose, traced from the previous landmark
    ''' location.
    ''' </summary>
    Public Sub subFindLmSimulated()
        Try

            Dim tlcNextPoint As typeMapCoordinate
            Dim tlcPrevLMLoc As typeMapCoordinate
            Dim tlcLMLoc As typeMapCoordinate
            Dim fltTheta As Single
            Dim intArrIdx As Integer

            ' With sngCameraFOV of 60, theta runs from -30 to 30 in 0.1 steps.
            tlcPrevLMLoc = tbpBotPose.Location

            'For all possible landmarks 
            For fltTheta = -sngCameraFOV / 2 To sngCameraFOV / 2 Step 0.1
                'Find the location in the detected direction
                tlcLMLoc = ftnLocationFromEstimatedPose(tbpBotPose, fltTheta, 180)

                'Trace the line between the location and the previous LM location
                tlcNextPoint = ftnFirstPointOnLine(tlcPrevLMLoc, tlcLMLoc)
                ' Stopping at the map edge keeps a trace from running off the map.
                Do Until (ftnMapLocationsEqual(tlcNextPoint, tlcLMLoc) = True) Or (ftnLocationOnMapEdge(tlcNextPoint) = True)

                    'Check if the next pixel is a LandMark
                    For intArrIdx = 0 To 127
                        If ftnMapLocationsEqual(tlcNextPoint, tlmLandMarkArray(intArrIdx).LandMarkLocation) Then tlmLandMarkArray(intArrIdx).LandMarkRecognized += 1
                    Next intArrIdx

                    tlcNextPoint = ftnNextPointOnLine(tlcNextPoint)
                Loop

            Next fltTheta
        Catch excError As Exception
            ' An exception ends the whole sweep and is only logged.
            frmDebug.subWriteLogs(" EXCEPTION In subFindLmSimulated :  " & excError.ToString)
        End Try
    End Sub

End Module
End Namespace
