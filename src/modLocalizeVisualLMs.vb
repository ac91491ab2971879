' Estimates the robot's pose from landmarks reported one at a time by a visual recognizer.
' ftnLocalizeUsingVisualLMsTop runs recognition and validates the result. It then logs the outcome
' and posts a valid/total count on the status line. ftnGetPoseUsingObjectRecognition pulls
' recognition strings within a time budget and decodes each with ftnDecodeRecognitionString. It
' turns each into a candidate pose with ftnFindPoseFromLM and folds accepted candidates into the
' running pose through ftnFindAvgPose. A candidate comes either from sweeping possible headings
' (ftnPoseFromLM_Loop) or from the reported Y rotation (ftnPoseFromYRotation). The functions share
' module state: strStatusDriving, the per-landmark counters in tlmLandMarkArray, and the boolStop
' and boolBotIsMoving flags, which cut the work short.
Namespace TorreRio
Module modLocalizeVisualLMs

    ' Top of GroupA (LMs + MC)
    Public Function ftnLocalizeUsingVisualLMsTop(ByVal tbpCurrentPose As typeBotPose, ByVal tbpReferencePose As typeBotPose, ByRef boolGoodVisualDLocalization As Boolean) As typeBotPose

        ' Any failing call falls through to the next statement, so the function still returns the
        ' last pose assigned to it, which starts as tbpCurrentPose.
        On Error Resume Next

        ' When boolStop is set, the input pose is returned unchanged and
        ' boolGoodVisualDLocalization keeps whatever value the caller passed in.
        ftnLocalizeUsingVisualLMsTop = tbpCurrentPose
        If Not boolStop Then
            Dim intValidRecognitions As Short
            Dim intTotalRecognitions As Short
            intValidRecognitions = 0
            intTotalRecognitions = 0
            Dim strSaveStatus As String = strStatusDriving + ": "
            ftnLocalizeUsingVisualLMsTop = ftnGetPoseUsingObjectRecognition(tbpCurrentPose, tbpReferencePose, intValidRecognitions, intTotalRecognitions)
            ftnLocalizeUsingVisualLMsTop = ftnValidatePose(ftnLocalizeUsingVisualLMsTop, tbpReferencePose, boolGoodVisualDLocalization)

            subEndImageRecognition()
            frmDebug.subWriteLogs(System.Drawing.Color.Green, "  ")
            frmDebug.subWriteLogs(System.Drawing.Color.Green, "  ")
            frmDebug.subWriteLogs(System.Drawing.Color.Green, " ##################################### ")
            frmDebug.subWriteLogs(System.Drawing.Color.Green, "  Completed Image Localization.  Valid  = " + CStr(intValidRecognitions) + ", Total = " + CStr(intTotalRecognitions))
            frmDebug.WritePose(CStr(ftnElapsedTime()) + "       Pose Derived From LM Recognition:", ftnLocalizeUsingVisualLMsTop)
            strStatusDriving = strSaveStatus + " LMs= " + CStr(intValidRecognitions) + "/" + CStr(intTotalRecognitions)
            frmTorreRioTop.subUpdateStatusLine()
            ' A pose that passed validation but came from zero accepted landmarks is reported as
            ' not good, while a failed validation stays False whatever the counts are.
            If boolGoodVisualDLocalization Then boolGoodVisualDLocalization = intValidRecognitions > 0

            frmTorreRioTop.subGuiUpdate()
        End If
    End Function

    ''' <summary>
    ''' Returns the input pose untouched when the recognizer is disabled, and skips the landmark
    ''' loop but still validates when the bot is moving. An exception is logged, and the result
    ''' keeps the last value assigned, so it is either the input pose or the validated pose.
    ''' </summary>
    Public Function ftnGetPoseUsingObjectRecognition(ByVal tbpCurrentPose As typeBotPose, ByVal tbpReferencePose As typeBotPose, _
                                                            ByRef intValidRecognitions As Short, ByRef intTotalRecognitions As Short) As typeBotPose
        Try
            ftnGetPoseUsingObjectRecognition = tbpCurrentPose
            If ftnVisualRecognizerEnabled() Then
                Dim strImageRecognized As String = ""
                Dim tbpNewPose As typeBotPose = tbpCurrentPose
                Dim boolValidPose As Boolean = False
                Dim boolValidLocation As Boolean = False
                Dim intBotOutOfLMValidRegion As Short = 0
                Dim intDistanceOutOfRange As Short = 0
                Dim intAngleOutOfRange As Short = 0
                ' Kept so each status update during the loop replaces only the landmark part of
                ' the status line instead of appending to it repeatedly.
                Dim strSaveStatus As String = strStatusDriving
                'this loop goes through every LM in the image and processes them but only if we are not moving
                If Not boolBotIsMoving Then
                    ' display the status
                    strStatusDriving = strSaveStatus + "  LMs= Searching ..."
                    frmTorreRioTop.subUpdateStatusLine()
                    ' draw the bot location
                    subDrawBot(tbpCurrentPose)
                    ' log the pose
                    frmDebug.subWritePoseIfVerbose("Pose Before Using LMs:", tbpCurrentPose)
                    ' clear the event queue to display all of the dots and status updates
                    subDoEventsIfMainThread()

                    ' loop through all the landmarks until we meet the termination condition
                    Dim tmeMyTime As Date = Now
                    ' The total budget is sngLocalizationTime seconds; for example, a value of 5
                    ' gives a deadline 5000 ms from now.
                    Dim tmeTimeOut As Date = tmeMyTime.AddMilliseconds(sngLocalizationTime * 1000)
                    ' This is 30% of the same budget (5 s gives 1.5 s). If no known landmark has
                    ' been counted by then, the loop gives up early.
                    Dim tmeTimeOutFirstLM As Date = tmeMyTime.AddMilliseconds(sngLocalizationTime * 300)
                    ' if we are lost, try using multiple LM localization
                    If ftnIAmLost(tbpBotPose) Then
                        ' Because the counters are preset here, the loop below continues from
                        ' them; if they already show 15 valid recognitions, the loop body never
                        ' runs.
                        tbpCurrentPose = ftnLocalizeMultipleLM_Top(intValidRecognitions, intTotalRecognitions)
                    End If
                    ' we are not lost, use single LM localization
                    Do While tmeMyTime < tmeTimeOut And intValidRecognitions < 15 And Not boolStop And Not boolShutDown And Not (tmeMyTime > tmeTimeOutFirstLM And intTotalRecognitions = 0)
                        boolValidPose = False
                        ' An empty string means nothing was recognized on this pass; the loop
                        ' still yields to the UI and refreshes the clock below.
                        strImageRecognized = ftnGetNextObject()
                        If strImageRecognized <> "" Then
                            ' Every landmark is checked against the same tbpReferencePose, not
                            ' against the pose being built up, so one bad sighting cannot shift
                            ' the checks applied to later ones.
                            tbpNewPose = ftnFindPoseFromLM(strImageRecognized, boolValidPose, tbpReferencePose, intTotalRecognitions, intBotOutOfLMValidRegion, intDistanceOutOfRange, intAngleOutOfRange)
                            If boolValidPose Then
                                tbpCurrentPose = ftnFindAvgPose(tbpCurrentPose, tbpNewPose, intValidRecognitions)
                            End If
                            ' Strips "object" from the text only for the status display; the pose
                            ' has already been computed from the full string.
                            If InStr(strImageRecognized, "object") <> 0 Then strImageRecognized = strImageRecognized.Replace("object", "")
                            strStatusDriving = strSaveStatus + " LMs= (" & intValidRecognitions & "/" & intTotalRecognitions & ") " & strImageRecognized
                            frmTorreRioTop.subUpdateStatusLine()
                        End If
                        ' Lets queued UI events run on each pass, so drawings and status updates
                        ' appear while the loop is still running.
                        subDoEventsIfMainThread()
                        tmeMyTime = Now()
                    Loop
                    If ftnVisualRecognizerEnabled() Then ' make sure the image visualizer is still enabled, it might have been closed on another thread for performance
                        strStatusDriving = strSaveStatus + " LMs= " & intValidRecognitions & "/" & intTotalRecognitions & " ; "
                    End If
                End If
                ' The validity flag from this call is local and discarded; the top-level caller
                ' validates the returned pose again with its own flag.
                ftnGetPoseUsingObjectRecognition = ftnValidatePose(tbpCurrentPose, tbpReferencePose, boolValidLocation)
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(System.Drawing.Color.Green, " EXCEPTION in ftnGetPoseUsingObjectRecognition")
        End Try
    End Function

    ''' <summary>
    ''' Decodes one recognition string, looks up the named landmark and counts the sighting. The
    ''' landmark must pass a validity-region test. The pose then comes from the Y rotation when one
    ''' is reported and enabled, and from the heading sweep otherwise. On failure the reason is
    ''' classified (range first, then angle) and the matching ByRef counter is bumped. The reference
    ''' pose is returned whenever no valid pose results.
    ''' </summary>
    Public Function ftnFindPoseFromLM(ByVal strImageRecognized As String, ByRef boolValidLocation As Boolean, ByVal tbpReferencePose As typeBotPose, _
                                      ByRef intTotalRecognitions As Short, ByRef intBotOutOfLMValidRegion As Short, _
                                      ByRef intDistanceOutOfRange As Short, ByRef intAngleOutOfRange As Short) As typeBotPose
        ' This default makes every rejection, unknown landmark or exception yield the reference
        ' pose.
        ftnFindPoseFromLM = tbpReferencePose
        Try
            Dim sngBotToLMRelativeAngle As Single
            Dim sngBotToLMAngle As Single
            Dim tbpPoseFromLM As typeBotPose
            Dim tirRecognizedLandmark As typeImageRecognized
            Dim tlmRecognizedLandMark As typeLandMark
            tirRecognizedLandmark = ftnDecodeRecognitionString(strImageRecognized)
            tlmRecognizedLandMark = ftnGetLandMarkDetails(tirRecognizedLandmark.Name, tirRecognizedLandmark.intNumber)
            sngBotToLMAngle = ftnLMtoBotAngle(tirRecognizedLandmark, tbpReferencePose.Orientation)
            sngBotToLMRelativeAngle = ftnRelativeLandMarkBearing(tirRecognizedLandmark)
            ' Every sighting of a known landmark is counted against it before any validation;
            ' LandMarkValid counts only accepted ones.
            If tlmRecognizedLandMark.LandMarkName = tirRecognizedLandmark.Name And tirRecognizedLandmark.Name <> "" Then tlmLandMarkArray(tirRecognizedLandmark.intNumber).LandMarkRecognized += 1
            ' Repaints the landmark editor only when the bot is stopped and the call is on the UI
            ' thread.
            If Not boolBotIsMoving And frmLandMarkEdit.Visible And Not frmTorreRioTop.InvokeRequired Then
                frmLandMarkEdit.Refresh()
            End If
            boolValidLocation = False
            frmDebug.subWriteLogs(System.Drawing.Color.Green, "  Localizing: " & CStr(intTotalRecognitions) & ":   LM = " & tirRecognizedLandmark.Name)

            ' ftnGetLandMarkDetails returns the last array entry when no name matches, so
            ' comparing the names is what confirms a real match; the empty-name test rejects an
            ' empty name.
            If tlmRecognizedLandMark.LandMarkName = tirRecognizedLandmark.Name And tirRecognizedLandmark.Name <> "" Then
                intTotalRecognitions += 1
                subDrawBotToLM(tlmRecognizedLandMark.LandMarkLocation, System.Drawing.Color.Red)
                'First check for the LM with the need for heading within a certain range '
                If Not ftnPoseWithinLMValidRegion(tbpReferencePose, tlmRecognizedLandMark) Then
                    intBotOutOfLMValidRegion += 1
                    boolValidLocation = False
                    subDrawBotToLM(tlmRecognizedLandMark.LandMarkLocation, System.Drawing.Color.Gray)
                    frmDebug.subWriteLogs(System.Drawing.Color.Green, " - - - - - - - -  - -   - - - -  Bot location outside of Land Mark Validity Region")
                Else
                    ' check for a location with no Y rotation
                    If tirRecognizedLandmark.sngYRotation = 9999 Or boolEnableYRotation = False Then
                        tbpPoseFromLM = ftnPoseFromLM(tlmRecognizedLandMark, tirRecognizedLandmark, boolValidLocation, tbpReferencePose)
                    Else
                        ' otherwise Get the pose from the y rotation
                        tbpPoseFromLM = ftnPoseFromYRotation(tlmRecognizedLandMark, tirRecognizedLandmark, sngBotToLMRelativeAngle, boolValidLocation, tbpReferencePose)
                    End If
                    If boolValidLocation Then
                        ftnFindPoseFromLM = tbpPoseFromLM
                        subDrawBotToLM(tlmRecognizedLandMark.LandMarkLocation, System.Drawing.Color.Green)
                        tlmLandMarkArray(tirRecognizedLandmark.intNumber).LandMarkValid += 1
                        frmDebug.WritePose("- - - - - - - - Pose From LM: ", tbpPoseFromLM)

                    ElseIf Math.Abs(ftnDistanceBetweenLocations(tbpReferencePose.Location, tlmRecognizedLandMark.LandMarkLocation) - tirRecognizedLandmark.Range) > _
                                Math.Sqrt(tbpReferencePose.LocationUncertainty.X ^ 2 + tbpReferencePose.LocationUncertainty.Y ^ 2) * sngGridSize ^ 2 Then
                        ' A range mismatch means the distance from the reference to the landmark
                        ' differs from the measured range by more than the uncertainty radius
                        ' times sngGridSize squared. For example, an uncertainty of (3,4) gives a
                        ' radius of 5, and a grid size of 2 makes the threshold 20.
                        intDistanceOutOfRange += 1
                        subDrawBotToLM(tlmRecognizedLandMark.LandMarkLocation, System.Drawing.Color.Blue)
                        frmDebug.subWriteLogs(System.Drawing.Color.Green, " - - - - - - - -  - -   - - - -  Range invalid for this Land Mark")
                    ElseIf Not ftnBotToLMAngleCheck(tlmRecognizedLandMark, sngBotToLMRelativeAngle) Then
                        ' The angle check is reached only when the range lies within tolerance, so
                        ' each failed sighting raises at most one of the diagnostic counters.
                        intAngleOutOfRange += 1
                        subDrawBotToLM(tlmRecognizedLandMark.LandMarkLocation, System.Drawing.Color.Yellow)
                        frmDebug.subWriteLogs(System.Drawing.Color.Green, " - - - - - - - -  - -   - - - -  Bot orientation invalid for this Land Mark")
                    Else
                        ' Neither the range test nor the angle test explains the rejection, so no
                        ' counter is raised.
                        frmDebug.subWriteLogs(System.Drawing.Color.Green, " - - - - - - - -  - -   - - - -  No location determined")
                    End If
                End If
            Else
                frmDebug.subWriteLogs(System.Drawing.Color.Green, " - - - - - - - -  - -   - - - -  Unknown LM")
            End If
            ' Runs after every decoded string, whatever the outcome, so the editor's counts stay
            ' current even for unknown landmarks.
            UpdateStats()
        Catch exError As Exception
            frmDebug.subWriteLogs(System.Drawing.Color.Green, " EXCEPTION in ftnFindPoseFromLM")
        End Try
    End Function

    ''' <summary>
    ''' Token 4 of the line is pixel Y. With boolMapUnits False (the arm's objects) the range stays
    ''' in cm from the camera; sngRange carries the same value as Range.
    ''' </summary>
    Public Function ftnDecodeRecognitionString(ByVal strImageRecognized As String, Optional ByVal boolMapUnits As Boolean = True) As typeImageRecognized
        ' Starting as "Null" means any parse failure or early exit yields a record that
        ' ftnFindPoseFromLM normally treats as an unknown landmark.
        ftnDecodeRecognitionString.Name = "Null"
        Try
            ' When the input has no carriage return of its own, the padding joins the first line
            ' and adds trailing tokens that Val reads as 0; otherwise it lands in a later line and
            ' is ignored.
            strImageRecognized += "  Null  Null" & vbCr
            Dim strParse() As String = strImageRecognized.Split(vbCr)
            If InStr(strParse(0), """") <> 0 Then
                ' The line splits on quotes into the prefix, the name and the rest. For ` object
                ' "Door" 1 2 320 240 150`, the rest splits on spaces into "", "1", "2", "320",
                ' "240", "150", …, so token 3 is pixel X (320), token 4 is pixel Y (240) and token
                ' 5 is the range (150).
                Dim strParse2() As String = strParse(0).Split(""""c)
                If UBound(strParse2) >= 2 Then
                    Dim strParse3() As String = strParse2(2).Split(" "c)
                    If UBound(strParse3) >= 5 Then
                        ' The prefix must be exactly "object " with a trailing space; any other
                        ' prefix resets the name to "Null".
                        If strParse2(0) = "object " Then
                            ftnDecodeRecognitionString.Name = strParse2(1)
                            If Val(strParse3(3)) >= 0 Then
                                ftnDecodeRecognitionString.intPixelX = Int(Val(strParse3(3)))
                            Else
                                ftnDecodeRecognitionString.intPixelX = 0
                            End If
                            ftnDecodeRecognitionString.intPixelY = Int(Math.Max(Val(strParse3(4)), 0))
                            ' A range glued to the next record, such as "150object", loses
                            ' "object"; Val then reads the leading number and returns 150.
                            If InStr(strParse3(5), "object") <> 0 Then strParse3(5) = strParse3(5).Replace("object", "  ")
                            If (Val(strParse3(5)) >= 0) And (InStr(strParse3(5), "object") = 0) Then
                                ftnDecodeRecognitionString.Range = Val(strParse3(5))
                            Else
                                ftnDecodeRecognitionString.Range = 0
                            End If
                            ' In map units, sngCameraOffset is added after conversion, even when
                            ' the raw range was clamped to 0.
                            If boolMapUnits Then ftnDecodeRecognitionString.Range = ftnCmToMapUnits(ftnDecodeRecognitionString.Range) + sngCameraOffset
                        Else
                            ftnDecodeRecognitionString.Name = "Null"
                        End If
                    End If
                    ' The rotation is parsed whenever the line held a quoted name, even if the
                    ' name was reset to "Null"; without a "Rotation" token at index 6, the 9999
                    ' value is stored.
                    If UBound(strParse3) >= 7 Then
                        If strParse3(6) = "Rotation" Then
                            ftnDecodeRecognitionString.sngYRotation = ftnConvertTo360(Val(strParse3(7)))
                        Else
                            ftnDecodeRecognitionString.sngYRotation = 9999
                        End If
                    Else
                        ftnDecodeRecognitionString.sngYRotation = 9999
                    End If
                End If
            Else
                ftnDecodeRecognitionString.Name = "Null"
            End If
            ' For names containing this marker, the last character is a digit d that scales the
            ' range by 2^(d−3). For example, a final 7 gives 16, so a range of 150 becomes 2400; a
            ' non-digit reads as 0 and gives 0.125.
            If InStr(ftnDecodeRecognitionString.Name, "_!#$") Then
                Dim sngScale As Single
                sngScale = Val(Right(ftnDecodeRecognitionString.Name, 1))
                Select Case sngScale
                    Case 0
                        sngScale = 0.125
                    Case 1
                        sngScale = 0.25
                    Case 2
                        sngScale = 0.5
                    Case 3
                        sngScale = 1
                    Case 4
                        sngScale = 2
                    Case 5
                        sngScale = 4
                    Case 6
                        sngScale = 8
                    Case 7
                        sngScale = 16
                    Case 8
                        sngScale = 32
                    Case 9
                        sngScale = 64
                End Select
                ftnDecodeRecognitionString.Range *= sngScale
            End If
            ' Copied after the scaling, so sngRange and Range always match on return.
            ftnDecodeRecognitionString.sngRange = ftnDecodeRecognitionString.Range
        Catch exError As Exception
            frmDebug.subWriteLogs(System.Drawing.Color.Green, " EXCEPTION in ftnDecodeRecognitionString")
        End Try
    End Function

    ''' <summary>
    ''' Shows the recognized and valid counts for the landmark currently selected in the editor; it
    ''' does nothing when called off the UI thread.
    ''' </summary>
    Private Sub UpdateStats()
        If Not frmTorreRioTop.InvokeRequired Then
            frmLandMarkEdit.TextBoxRecognized.Text = tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkRecognized
            frmLandMarkEdit.TextBoxValid.Text = tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValid
            If frmLandMarkEdit.Visible Then frmLandMarkEdit.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Linear search that returns the landmark's index through the ByRef parameter. The search
    ''' stops at the last index even without a match, and stops early on boolStop, returning
    ''' whichever entry it reached.
    ''' </summary>
    Public Function ftnGetLandMarkDetails(ByVal strLandMarkName As String, ByRef intLandMarkNo As Short) As typeLandMark
        ftnGetLandMarkDetails.LandMarkLocation.X = -1000
        ftnGetLandMarkDetails.LandMarkLocation.Y = -1000
        ftnGetLandMarkDetails.LandMarkName = ""
        intLandMarkNo = -1
        Dim intTotalLandMarks As Short = UBound(tlmLandMarkArray)
        Do
            intLandMarkNo = intLandMarkNo + 1
        Loop Until intLandMarkNo = intTotalLandMarks Or strLandMarkName = tlmLandMarkArray(intLandMarkNo).LandMarkName Or boolStop
        ftnGetLandMarkDetails = tlmLandMarkArray(intLandMarkNo)
    End Function

    Public Function ftnLMtoBotAngle(ByVal tirRecognizedLandmark As typeImageRecognized, ByVal sngBotOrientation As Single) As Single
        Try
            ' The bot heading plus the relative bearing gives the direction from the bot to the
            ' landmark, and adding 180 reverses it. For example, a heading of 90 and a bearing of
            ' 10 give 280.
            ftnLMtoBotAngle = ftnConvertTo360(180 + ftnConvertTo360(sngBotOrientation + ftnRelativeLandMarkBearing(tirRecognizedLandmark)))
        Catch exError As Exception
            ftnLMtoBotAngle = 0
        End Try
    End Function

    Public Function ftnRelativeLandMarkBearing(ByVal tirRecognizedLandmark As typeImageRecognized) As Single
        Try
            ' This is the raw pixel bearing, positive left of centre. For example, a width of 640,
            ' an FOV of 60 and pixel X 160 give (320−160)/640·60 = 15°.
            ftnRelativeLandMarkBearing = ((ticCameraResolution.X \ 2) - tirRecognizedLandmark.intPixelX) / ticCameraResolution.X * sngCameraFOV
            Dim sngCameraAngleRadians As Single
            sngCameraAngleRadians = ftnDegreeToRadian(ftnRelativeLandMarkBearing)
            Dim sngX, sngY As Single
            ' Re-expresses the landmark position relative to the point shifted by sngCameraOffset.
            ' With a range of 100, 15° and an offset of 10: x = 106.6, y = 25.9, giving a bearing
            ' of about 13.6°.
            sngX = tirRecognizedLandmark.Range * Math.Cos(sngCameraAngleRadians) + sngCameraOffset
            sngY = tirRecognizedLandmark.Range * Math.Sin(sngCameraAngleRadians)
            ' Guards the division when x is near 0; Atan otherwise keeps the result between −90
            ' and 90.
            If Math.Abs(sngX) < 0.01 Then
                ftnRelativeLandMarkBearing = 90
            Else
                ftnRelativeLandMarkBearing = ftnRadianToDegree(Math.Atan(sngY / sngX))
            End If
        Catch exError As Exception
            ftnRelativeLandMarkBearing = 145
        End Try
    End Function

    Public Function ftnPoseFromLM(ByVal tlmLandMark As typeLandMark, ByVal tirLandMark As typeImageRecognized, ByRef boolValidLocation As Boolean, ByVal tbpReferencePose As typeBotPose) As typeBotPose
        ' If the height correction fails, the assignment is skipped and the sweep uses the range
        ' as decoded.
        On Error Resume Next
        boolValidLocation = False 'Initialize boolValidLocation as False
        tirLandMark.Range = ftnRangeCorrectForHeight(tlmLandMark, tirLandMark)
        Return ftnPoseFromLM_Loop(tlmLandMark, tirLandMark, boolValidLocation, tbpReferencePose)
    End Function

    ''' <summary>
    ''' Tries every whole-degree heading in the reference pose's range. For each, it places the bot
    ''' at the measured range from the landmark along the implied line of sight and keeps the
    ''' positions ftnLocationOKForLM accepts. The span of accepted headings gives the orientation
    ''' and its uncertainty. The bounding box of accepted positions gives the location uncertainty.
    ''' </summary>
    Public Function ftnPoseFromLM_Loop(ByVal tlmLandMark As typeLandMark, ByVal tirLandMark As typeImageRecognized, ByRef boolValidLocation As Boolean, ByVal tbpReferencePose As typeBotPose) As typeBotPose
        Try
            Dim intBotToLMAngle, intLowAngle, intStartAngle, intEndAngle As Short
            Dim sngBotToLMAngle As Single
            Dim tcrPossibleLoc, tcrMax, tcrMin As typeMapCoordinate
            Dim intIndex As Short
            ' Added LocationUnvertainty to points so we get pose uncertainty maximums from LocationUncertainty (i.e., not 17.5 cm)
            tcrMin.X = tbpReferencePose.Location.X + tbpReferencePose.LocationUncertainty.X
            tcrMin.Y = tbpReferencePose.Location.Y + tbpReferencePose.LocationUncertainty.Y
            tcrMax.X = 0
            tcrMax.Y = 0
            subFindStartEndAngles(tbpReferencePose, intStartAngle, intEndAngle)
            ' Low starts at the end of the sweep and high at the start, so the first accepted
            ' heading sets both.
            intLowAngle = intEndAngle
            intBotToLMAngle = intStartAngle
            For intIndex = intStartAngle To intEndAngle
                sngBotToLMAngle = ftnLMtoBotAngle(tirLandMark, ftnConvertTo360(intIndex))
                tcrPossibleLoc = ftnLocationFromLocation(tlmLandMark.LandMarkLocation, sngBotToLMAngle, tirLandMark.Range)
                If ftnLocationOKForLM(tcrPossibleLoc, tlmLandMark, tbpReferencePose) Then
                    If intIndex < intLowAngle Then intLowAngle = intIndex
                    If intIndex > intBotToLMAngle Then intBotToLMAngle = intIndex
                    If tcrPossibleLoc.X > tcrMax.X Then tcrMax.X = tcrPossibleLoc.X
                    If tcrPossibleLoc.Y > tcrMax.Y Then tcrMax.Y = tcrPossibleLoc.Y
                    If tcrPossibleLoc.X < tcrMin.X Then tcrMin.X = tcrPossibleLoc.X
                    If tcrPossibleLoc.Y < tcrMin.Y Then tcrMin.Y = tcrPossibleLoc.Y
                    boolValidLocation = True
                    subDrawSmallLimeCircle(tcrPossibleLoc)
                End If
            Next
            If boolValidLocation Then
                If ftnOrientationPointsRight(tbpReferencePose.Orientation) Then
                    ' Converting to ±180 keeps headings on both sides of 0 close. For example,
                    ' accepted headings of 5 and 355 become 5 and −5, giving a half-span of 5
                    ' rather than 175.
                    ftnPoseFromLM_Loop.OrientationUncertainty = Math.Abs((ftnConvertTo180(intBotToLMAngle) - ftnConvertTo180(intLowAngle))) \ 2
                Else
                    ftnPoseFromLM_Loop.OrientationUncertainty = Math.Abs((intBotToLMAngle - intLowAngle)) \ 2
                End If
                ' The midpoint is computed before the 20-degree cap, so the cap changes only the
                ' reported uncertainty, not the heading.
                ftnPoseFromLM_Loop.Orientation = ftnConvertTo360(intLowAngle + ftnPoseFromLM_Loop.OrientationUncertainty)
                If ftnPoseFromLM_Loop.OrientationUncertainty > 20 Then ftnPoseFromLM_Loop.OrientationUncertainty = 20
                ' Half the width of the accepted-position bounding box, truncated by integer
                ' division.
                ftnPoseFromLM_Loop.LocationUncertainty.X = (tcrMax.X - tcrMin.X) \ 2
                ftnPoseFromLM_Loop.LocationUncertainty.Y = (tcrMax.Y - tcrMin.Y) \ 2
                ftnPoseFromLM_Loop = ftnMinPoseUncertainty(ftnPoseFromLM_Loop)
                ' The location is recomputed from the chosen heading rather than taken from the
                ' centre of the bounding box.
                sngBotToLMAngle = ftnLMtoBotAngle(tirLandMark, ftnPoseFromLM_Loop.Orientation)
                ftnPoseFromLM_Loop.Location = ftnLocationFromLocation(tlmLandMark.LandMarkLocation, sngBotToLMAngle, tirLandMark.Range)
                ' The final validation can still clear boolValidLocation, which makes
                ' ftnFindPoseFromLM fall back to the reference pose.
                ftnPoseFromLM_Loop = ftnValidatePose(ftnPoseFromLM_Loop, tbpReferencePose, boolValidLocation)
            Else
                ' If we cant see for sure there is a valid orientation, return the original location
                ftnPoseFromLM_Loop = tbpReferencePose
                subDrawSmallRedCircle(ftnPoseFromLM_Loop.Location)
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(System.Drawing.Color.Green, " EXCEPTION in ftnPoseFromLM_Loop")
        End Try
    End Function

    ''' <summary>
    ''' Decides which side of the landmark the bot is on from the dominant axis of the
    ''' landmark-minus-reference offset. It then places the bot at the measured range, divided by
    ''' sngGridSize, along the reported Y rotation. The heading is the direction to the landmark
    ''' minus its pixel bearing. The result is accepted only if both location checks pass; otherwise
    ''' the reference pose is returned.
    ''' </summary>
    Public Function ftnPoseFromYRotation(ByVal tlmLandMark As typeLandMark, ByVal tirLandMark As typeImageRecognized, _
                                         ByVal sngBottoLMRelativeAngle As Single, ByRef boolValidLocation As Boolean, ByVal tbpReferencePose As typeBotPose) As typeBotPose
        Dim shtXToleft As Short
        Dim shtYToleft As Short
        shtXToleft = tlmLandMark.LandMarkLocation.X - tbpReferencePose.Location.X
        shtYToleft = tlmLandMark.LandMarkLocation.Y - tbpReferencePose.Location.Y
        ftnPoseFromYRotation = tbpReferencePose
        ' Example: a landmark at (10,50) and a reference at (12,20) give offsets of (−2,30). Y
        ' dominates and is positive, so a range of 40, a grid size of 2 and a rotation of 0 place
        ' the bot at (10,30).
        If Math.Abs(shtYToleft) > Math.Abs(shtXToleft) Then
            If shtYToleft < 0 Then
                ftnPoseFromYRotation.Location.X = tlmLandMark.LandMarkLocation.X - ((tirLandMark.Range * Math.Sin(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize)
                ftnPoseFromYRotation.Location.Y = tlmLandMark.LandMarkLocation.Y + (((tirLandMark.Range * Math.Cos(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize))
            Else
                ftnPoseFromYRotation.Location.X = tlmLandMark.LandMarkLocation.X + ((tirLandMark.Range * Math.Sin(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize)
                ftnPoseFromYRotation.Location.Y = tlmLandMark.LandMarkLocation.Y - (((tirLandMark.Range * Math.Cos(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize))
            End If
        ElseIf shtXToleft > 0 Then
            ftnPoseFromYRotation.Location.X = tlmLandMark.LandMarkLocation.X - ((tirLandMark.Range * Math.Cos(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize)
            ftnPoseFromYRotation.Location.Y = tlmLandMark.LandMarkLocation.Y - ((tirLandMark.Range * Math.Sin(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize)
        Else
            ftnPoseFromYRotation.Location.X = tlmLandMark.LandMarkLocation.X + ((tirLandMark.Range * Math.Cos(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize)
            ftnPoseFromYRotation.Location.Y = tlmLandMark.LandMarkLocation.Y + ((tirLandMark.Range * Math.Sin(ftnDegreeToRadian(tirLandMark.sngYRotation))) / sngGridSize)
        End If
        ' Example: if the landmark lies at 90° from the computed location and its pixel bearing is
        ' 15°, the heading becomes 75.
        ftnPoseFromYRotation.Orientation = ftnConvertTo360(ftnP1ToP2Angle(ftnPoseFromYRotation.Location, tlmLandMark.LandMarkLocation) - _
                                                          CSng(((ticCameraResolution.X \ 2) - tirLandMark.intPixelX) / ticCameraResolution.X * sngCameraFOV))
        If ftnLocationValidForLM(ftnPoseFromYRotation.Location, tlmLandMark, tbpReferencePose) And _
           ftnLocationWithinPose(ftnPoseFromYRotation.Location, tbpReferencePose) Then
            boolValidLocation = True
        Else
            boolValidLocation = False
            ' Reset so that a rejected location never leaks out; the caller sees the reference
            ' pose and a False flag.
            ftnPoseFromYRotation = tbpReferencePose
        End If
    End Function

End Module
End Namespace
