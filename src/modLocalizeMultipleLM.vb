Namespace TorreRio
''' <summary>
''' Triangulates the pose from the two landmarks seen most often in the recognition queue, then
''' refines it by searching headings around the current global estimate.
''' </summary>
Module modLocalizeMultipleLM

    'Date: December 30, 2010
    'Requirement from Design Specification: CG-3
    Public Function ftnLocalizeMultipleLM_Top(ByRef intValidRecognitions As Integer, ByVal intTotalRecognitions As Integer) As typeBotPose

        'OBJECTIVE: Run pose from multiple landmarks, validate, average and return  1 results
        Dim boolPoseFromMutipleLM As Boolean = False
        Dim tbpPoseFromMutipleLM, tbpAveragePose As typeBotPose
        ' The average starts from the current global pose, so the triangulated fix is blended into
        ' it rather than replacing it.
        tbpAveragePose = tbpBotPose

        'FIND POSE DUE TO MULTIPLE LM
        tbpPoseFromMutipleLM = ftnPoseIfMultipleLM(Now.AddMilliseconds(sngLocalizationTime * 200), boolPoseFromMutipleLM)
        ' The call above waits for recognitions until sngLocalizationTime times 200 ms from now; a
        ' value of 5 allows one second.
        subDoEventsIfMainThread()

        ' Overlap, uncertainty floor and averaging apply only to a validated fix; otherwise the
        ' pose from ftnPoseIfMultipleLM is returned as it came back.
        If boolPoseFromMutipleLM Then
            tbpPoseFromMutipleLM = ftnFindPoseOverlap(tbpPoseFromMutipleLM, tbpBotPose)
            tbpPoseFromMutipleLM = ftnMinPoseUncertainty(tbpPoseFromMutipleLM)
            frmDebug.subWritePoseIfVerbose(">>>>>>>>>>>>> Pose Due To Multiple LMs ", tbpPoseFromMutipleLM)

            Dim intNumberOfPasses As Integer

            ' Each pass feeds the previous result back in with the same fix. When X plus Y
            ' uncertainty exceeds 40 inches the fix gets 7 passes, otherwise 2.
            If tbpBotPose.LocationUncertainty.X + tbpBotPose.LocationUncertainty.Y > ftnInchesToMapUnits(40) Then
                For intNumberOfPasses = 1 To 7
                    tbpAveragePose = ftnFindAvgPose(tbpAveragePose, tbpPoseFromMutipleLM, intValidRecognitions)
                Next
                intTotalRecognitions = 7
            Else
                For intNumberOfPasses = 1 To 2
                    tbpAveragePose = ftnFindAvgPose(tbpAveragePose, tbpPoseFromMutipleLM, intValidRecognitions)
                Next
                intTotalRecognitions = 2
            End If

            frmDebug.subWritePoseIfVerbose(">>>>>>>>>>>>> Pose Due To Multiple LMs ", tbpPoseFromMutipleLM)
            ' The averaged pose, not the raw fix logged above, is what gets returned.
            tbpPoseFromMutipleLM = tbpAveragePose
        End If


        'RETURN THE POSE
        Return tbpPoseFromMutipleLM

    End Function


    'Date: December 3, 2010
    'Requirement from Design Specification: CG-4
    Function ftnPoseIfMultipleLM(ByVal timeOut As DateTime, ByRef boolMutiLocated As Boolean) As typeBotPose

        'OBJECTIVE: Determine location estimate based on multiple LMs
        On Error Resume Next
        ' With On Error Resume Next a failing statement is skipped and execution continues, so
        ' values keep whatever they held before it.
        If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.Violet, " >>>>>>>>>>>>> Starting Pose Determination Using Mutiple LandMark Triangulation  <<<<<<<<<<<")
        If boolVerboseLogFile Then frmDebug.subWritePoseIfVerbose(">>>>>>>>>>>>> Before MutipleLandMarks: tbpBotPose ", tbpBotPose)

        ' Starts as the current global pose, which is what comes back when no landmark pair is
        ' found.
        Dim tbpPoseFromMultipleLM As typeBotPose = tbpBotPose

        Dim sngRelativeLandMark1Bearing, sngRelativeLandMark2Bearing, sngLM1ToLM2Angle, sngAngleToLandMark As Single
        Dim tirMostRecognizedLandMark1, tirMostRecognizedLandMark2 As New typeImageRecognized
        ' An empty Name marks a slot the vote did not fill; both names must be set before
        ' triangulating.
        tirMostRecognizedLandMark1.Name = ""
        tirMostRecognizedLandMark2.Name = ""

        ' Waits for at least 12 queued recognitions, the timeout, or a stop or shutdown, pumping
        ' UI events meanwhile. After a timeout, whatever entries are queued are still voted on.
        While RecognizedImagesQueue.Count < 12 And Now < timeOut And Not boolStop And Not boolShutDown
            subDoEventsIfMainThread()
        End While

        'DETERMINE WHICH TWO LMS ARE IN VIEW
        subFindMostRecognizedLandMarks(tirMostRecognizedLandMark1, tirMostRecognizedLandMark2)


        'ENSURE THAT TWO VALID LMS ARE IN VIEW
        If (tirMostRecognizedLandMark1.Name <> "" And tirMostRecognizedLandMark2.Name <> "") Then

            'TWO USABLE LANDMARKS ARE PRESENT
            'THESE TWO LANDMARKS ARE THE MOST LIKLEY TO PROVIDE VALID POSES
            'NOW CONVERGE ON THE BEST SOLUTION
            'USE GRADIENT DECENT TO MOVE TO THE BEST ESTIMATE
            'THE SEARCH IS SHORTCUT BY DETERMINING THE INTERSECTION OF THE TWO RANGE CIRCLES
            'THIS PROVIDES THE LOCATION THAT BEST FITS BOTH LANDMARKS

            Dim tlmLandMark1 As typeLandMark = tlmLandMarkArray(tirMostRecognizedLandMark1.intNumber)
            sngAngleToLandMark = ftnLMtoBotAngle(tirMostRecognizedLandMark1, tbpBotPose.Orientation)
            sngRelativeLandMark1Bearing = ftnRelativeLandMarkBearing(tirMostRecognizedLandMark1)

            sngAngleToLandMark = ftnLMtoBotAngle(tirMostRecognizedLandMark2, tbpBotPose.Orientation)
            sngRelativeLandMark2Bearing = ftnRelativeLandMarkBearing(tirMostRecognizedLandMark2)

            ' Absolute difference of the two camera bearings after ftnConvertTo180. Every search
            ' candidate is checked against this subtended angle with a tolerance of 10.
            sngLM1ToLM2Angle = Math.Abs(ftnConvertTo180(sngRelativeLandMark2Bearing) - ftnConvertTo180(sngRelativeLandMark1Bearing))

            ' Sets boolMutiLocated; the validation below can clear it again.
            tbpPoseFromMultipleLM = ftnPoseFromMultipleLM(tirMostRecognizedLandMark1, tirMostRecognizedLandMark2, sngLM1ToLM2Angle, boolMutiLocated)

            If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.Violet, ">>>>>>>>>>>>>  LandMarks Used: " & tirMostRecognizedLandMark1.Name & " and " & tirMostRecognizedLandMark2.Name)

            tbpPoseFromMultipleLM = ftnValidatePose(tbpPoseFromMultipleLM, tbpBotPose, boolMutiLocated)
            If boolMutiLocated Then frmDebug.WritePose(">>>>>>>>>>>>> Pose Using Multiple LandMarks ", tbpPoseFromMultipleLM)

            Return tbpPoseFromMultipleLM

        Else

            'DID NOT LOCATE TWO LMS TO CALCULATE POSE
            If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.Violet, " >>>>>>>>>>>>> Did not find two valid LandMarks to compute pose")
            ' This path must clear the flag itself, since no triangulation runs to set it.
            boolMutiLocated = False
            Return tbpPoseFromMultipleLM
        End If


    End Function

    'THE TWO LANDMARKS MOST LIKELY TO CREATE VALID LOCATION ESTIMATES ARE FOUND
    'THEY ARE FOUND USING A VOTING ALGORITHM
    'EACH RECOGNIZED LANDMARK GETS TO VOTE FOR THE MOST POPULAR VOTING
    'ONCE THE MOST POPULAR LANDMARKS ARE SELECTED POSE ESTIMATES ARE GENERATED
    Sub subFindMostRecognizedLandMarks(ByRef tirMostRecognizedLandMark1 As typeImageRecognized, ByRef tirMostRecognizedLandMark2 As typeImageRecognized)

        ' Counts sightings per landmark in a copy of the queue and hands back the top two, with
        ' averaged range and pixel X, through the ByRef arguments.
        On Error Resume Next

        Dim strOneRecognizedImage As String
        Dim tirOneRecognizedLandMark As typeImageRecognized
        Dim tlmOneLandMark As typeLandMark
        Dim intLM, intHighestCount, intCurrentCount As Integer
        ' Each array is indexed by landmark number and holds UBound plus one entries.
        Dim intLMCount(UBound(tlmLandMarkArray)) As Integer
        Dim sngRange(UBound(tlmLandMarkArray)) As Single
        Dim sngBearing(UBound(tlmLandMarkArray)) As Single

        'INITIALIZE ELECTION AND QUEUE
        For intLM = 0 To UBound(tlmLandMarkArray)
            intLMCount(intLM) = 0
            sngRange(intLM) = 0
            sngBearing(intLM) = 0
        Next
        Dim RecognizedImagesQueueCopy As Queue = New Queue
        ' Votes are taken from a shallow copy, so dequeuing here leaves the shared queue
        ' untouched.
        RecognizedImagesQueueCopy = CType(RecognizedImagesQueue.Clone, Queue)

        'FIND THE TWO LARGEST VOTE GETTERS
        If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.Purple, ">>>>>>>>>>>>> subFindMostRecognizedLandMarks: Images in Queue <<<<<<<<<<<<<<<<<<<" & CStr(RecognizedImagesQueueCopy.Count))

        ' The loop runs until the copy is empty, so a copy of 12 gives at most 12 votes.
        While RecognizedImagesQueueCopy.Count > 0 And Not boolStop And Not boolShutDown
            strOneRecognizedImage = Convert.ToString(RecognizedImagesQueueCopy.Dequeue())
            If strOneRecognizedImage <> "" Then

                'GET NEXT RECOGNIZED LANDMARK
                tirOneRecognizedLandMark = ftnDecodeRecognitionString(strOneRecognizedImage)
                ' A sighting counts only when the bot is not outside that landmark's valid region.
                tlmOneLandMark = ftnGetLandMarkDetails(tirOneRecognizedLandMark.Name, tirOneRecognizedLandMark.intNumber)

                'IS THE BOT FOR SURE NOT OUTSIDE THIS LM'S VALID REGION
                If ftnBotWithinLMValidRegion(tlmOneLandMark) Then

                    intLMCount(tirOneRecognizedLandMark.intNumber) += 1
                    ' The count already includes this sighting, so all sightings weigh equally.
                    ' Range passes through CInt, so both averages are whole numbers.
                    sngRange(tirOneRecognizedLandMark.intNumber) = ftnRollingAverage(intLMCount(tirOneRecognizedLandMark.intNumber), CInt(sngRange(tirOneRecognizedLandMark.intNumber)), CInt(tirOneRecognizedLandMark.Range))
                    sngBearing(tirOneRecognizedLandMark.intNumber) = ftnRollingAverage(intLMCount(tirOneRecognizedLandMark.intNumber), CInt(sngBearing(tirOneRecognizedLandMark.intNumber)), tirOneRecognizedLandMark.intPixelX)

                End If

            End If
        End While

        'FIND TOP TWO VOTE GETTERS
        intHighestCount = 1
        ' Both thresholds start at 1, so a landmark needs at least 2 counted sightings to be
        ' picked; otherwise its Name stays empty.
        intCurrentCount = 1
        ' The last two entries of tlmLandMarkArray are never candidates.
        For intLM = 0 To UBound(tlmLandMarkArray) - 2

            ' Single-pass top-two selection. A new leader pushes the old one into second place;
            ' the tests are strict, so on equal counts the lower landmark number wins.
            If intLMCount(intLM) > intHighestCount Then
                '7TH GRAD WAY TO SORT OF ONE
                If ftnBotWithinLMValidRegion(tlmLandMarkArray(intLM)) Then
                    tirMostRecognizedLandMark2 = tirMostRecognizedLandMark1
                    'MOVE FIRST TO SECOND
                    tirMostRecognizedLandMark1.Name = tlmLandMarkArray(intLM).LandMarkName
                    tirMostRecognizedLandMark1.intNumber = intLM
                    tirMostRecognizedLandMark1.Range = sngRange(intLM)
                    tirMostRecognizedLandMark1.intPixelX = CInt(sngBearing(intLM))  'ONLY NEEDED FOR TRACKING
                    ' The old leader's count becomes the bar a later landmark must beat for second
                    ' place.
                    intCurrentCount = intHighestCount
                    intHighestCount = intLMCount(intLM)
                End If

            ElseIf intLMCount(intLM) > intCurrentCount Then
                'AMONG LESSER LANDMARKS WHO HAS THE MOST SIGHTINGS
                If ftnBotWithinLMValidRegion(tlmLandMarkArray(intLM)) Then
                    tirMostRecognizedLandMark2.Name = tlmLandMarkArray(intLM).LandMarkName
                    tirMostRecognizedLandMark2.intNumber = intLM
                    tirMostRecognizedLandMark2.Range = sngRange(intLM)
                    tirMostRecognizedLandMark2.intPixelX = CInt(sngBearing(intLM))  'ONLY NEEDED FOR TRACKING
                    intCurrentCount = intLMCount(intLM)
                End If

            End If

        Next

        If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.Violet, " >>>>>>>>>>>>> Most Recognized LMs = " & tirMostRecognizedLandMark1.Name & " " & tirMostRecognizedLandMark2.Name)

    End Sub
    ''' <summary>
    ''' Integer rolling mean where intCurrentNumber already counts the new value. Division
    ''' truncates, and an average times the count beyond Integer range throws.
    ''' </summary>
    Public Function ftnRollingAverage(ByVal intCurrentNumber As Integer, ByVal intCurrentAverage As Integer, ByVal intNewValue As Integer) As Integer

        'THIS FUNCTION COMPUTES THE NEW ROLLING AVERAGE GIVEN A NEW NUMBER TO ADD
        If intCurrentNumber = 0 Then
            ' A count of 0 averages old and new as a pair: (10 + 20) \ 2 = 15.
            Return (intCurrentAverage + intNewValue) \ 2
        Else
            ' Example: count 3, average 100, new value 106 gives (200 + 106) \ 3 = 102.
            Return (intCurrentAverage * (intCurrentNumber - 1) + intNewValue) \ intCurrentNumber
        End If

    End Function
    ''' <summary>
    ''' Places the robot from two landmark range circles, searches for the best heading and
    ''' validates. If the first candidate fails validation, a second on the other side of the
    ''' baseline is tried.
    ''' </summary>
    Function ftnPoseFromMultipleLM(ByVal tirMostRecognizedLandMark1 As typeImageRecognized, ByVal tirMostRecognizedLandMark2 As typeImageRecognized, ByVal sngLM1ToLM2Angle As Single, ByRef boolValidLocation As Boolean) As typeBotPose

        On Error Resume Next
        ' Starts from the current global pose so fields the steps below leave alone keep their
        ' current values.
        Dim tbpPoseByMultipleLM As typeBotPose = tbpBotPose

        ' Only ftnValidatePose sets this true.
        boolValidLocation = False

        Dim sngDistanceBetweenLandMarks As Single
        Dim sngAngleFromLandMark1ToLandMark2 As Single
        Dim tlmLandMark1 As typeLandMark
        Dim tlmLandMark2 As typeLandMark
        Dim trvRangeVector As typeRangeVector

        'SORT LANDMARKS BY RANGE
        If tirMostRecognizedLandMark2.Range < tirMostRecognizedLandMark1.Range Then
            ' After the swap landmark 1 is the nearer one by raw range; its circle anchors the
            ' placement and the search.
            Dim tirTempLM As typeImageRecognized = tirMostRecognizedLandMark2
            tirMostRecognizedLandMark2 = tirMostRecognizedLandMark1
            tirMostRecognizedLandMark1 = tirTempLM
        End If

        'CALCULATE POSE BASED ON TWO LANDMARK BEARINGS AND THEIR RELATIVE ANGLE
        tlmLandMark1 = tlmLandMarkArray(tirMostRecognizedLandMark1.intNumber)
        tlmLandMark2 = tlmLandMarkArray(tirMostRecognizedLandMark2.intNumber)

        ' Ranges are height-corrected before use. These corrected ByVal copies are what the search
        ' receives.
        tirMostRecognizedLandMark1.Range = ftnRangeCorrectForHeight(tlmLandMark1, tirMostRecognizedLandMark1)
        tirMostRecognizedLandMark2.Range = ftnRangeCorrectForHeight(tlmLandMark2, tirMostRecognizedLandMark2)

        'COMPUTE DISTANCE AND ANGLE BETWEEN LANDMARKS
        sngAngleFromLandMark1ToLandMark2 = ftnP1ToP2Angle(tlmLandMark1.LandMarkLocation, tlmLandMark2.LandMarkLocation)
        sngDistanceBetweenLandMarks = ftnDistanceBetweenLocations(tlmLandMark1.LandMarkLocation, tlmLandMark2.LandMarkLocation)

        'USE LAW OF COSINES TO CALCU ANGLE BETWEEN LANDMARKS WITH VERTEX AT ROBOT LOCATION 
        trvRangeVector.sngRange = tirMostRecognizedLandMark1.Range
        ' Law of cosines at landmark 1: cosine of the angle between the baseline to landmark 2 and
        ' the line to the robot. Example: r1 = 3, baseline 4, r2 = 5 gives 0, so 90 degrees.
        trvRangeVector.sngAngle = ((tirMostRecognizedLandMark1.Range ^ 2 + sngDistanceBetweenLandMarks ^ 2 - tirMostRecognizedLandMark2.Range ^ 2) / (2 * tirMostRecognizedLandMark1.Range * sngDistanceBetweenLandMarks))
        ' When the circles do not meet, the value leaves -1..1; clamping keeps Acos defined.
        ' Example: r1 = 1, r2 = 1, baseline 3 gives 1.5, clamped to 1, angle 0, so the robot lands
        ' on the baseline.
        If trvRangeVector.sngAngle > 1 Then trvRangeVector.sngAngle = 1
        If trvRangeVector.sngAngle < -1 Then trvRangeVector.sngAngle = -1
        ' Converted to degrees and combined with the baseline bearing to give the direction from
        ' landmark 1 to the robot.
        trvRangeVector.sngAngle = -(sngAngleFromLandMark1ToLandMark2 + ftnRadianToDegree(Math.Acos(trvRangeVector.sngAngle)))

        tbpPoseByMultipleLM.Location = ftnLocationFromLocation(tlmLandMark1.LandMarkLocation, trvRangeVector.sngAngle, trvRangeVector.sngRange)
        ' Caps bound the search window: location uncertainty at most 20 inches and heading at most
        ' 25 degrees, so at most 51 one-degree headings are tried.
        tbpPoseByMultipleLM.LocationUncertainty.X = CShort(Math.Min(tbpBotPose.LocationUncertainty.X, ftnInchesToMapUnits(20)))
        tbpPoseByMultipleLM.LocationUncertainty.Y = CShort(Math.Min(tbpBotPose.LocationUncertainty.Y, ftnInchesToMapUnits(20)))
        tbpPoseByMultipleLM.OrientationUncertainty = CShort(Math.Min(tbpBotPose.OrientationUncertainty, 25))

        'SEARCH FOR BEST FIT
        tbpPoseByMultipleLM = ftnPoseFromMultipleLM_Search(tirMostRecognizedLandMark1, tirMostRecognizedLandMark2, sngLM1ToLM2Angle, tbpPoseByMultipleLM)
        tbpPoseByMultipleLM = ftnMinPoseUncertainty(tbpPoseByMultipleLM)
        tbpPoseByMultipleLM = ftnValidatePose(tbpPoseByMultipleLM, tbpBotPose, boolValidLocation)

        ' Second attempt. It repeats the first except that the angle at landmark 1 is taken on
        ' the other side of the baseline.
        If boolValidLocation = False Then
            'flip bot 180 if not valid

            'USE LAW OF COSINES TO CALCU ANGLE BETWEEN LANDMARKS WITH VERTEX AT ROBOT LOCATION 
            trvRangeVector.sngRange = tirMostRecognizedLandMark1.Range
            trvRangeVector.sngAngle = ((tirMostRecognizedLandMark1.Range ^ 2 + sngDistanceBetweenLandMarks ^ 2 - tirMostRecognizedLandMark2.Range ^ 2) / (2 * tirMostRecognizedLandMark1.Range * sngDistanceBetweenLandMarks))
            If trvRangeVector.sngAngle > 1 Then trvRangeVector.sngAngle = 1
            If trvRangeVector.sngAngle < -1 Then trvRangeVector.sngAngle = -1
            trvRangeVector.sngAngle = -(sngAngleFromLandMark1ToLandMark2 - ftnRadianToDegree(Math.Acos(trvRangeVector.sngAngle)))

            tbpPoseByMultipleLM.Location = ftnLocationFromLocation(tlmLandMark1.LandMarkLocation, trvRangeVector.sngAngle, trvRangeVector.sngRange)
            tbpPoseByMultipleLM.LocationUncertainty.X = CShort(Math.Min(tbpBotPose.LocationUncertainty.X, ftnInchesToMapUnits(20)))
            tbpPoseByMultipleLM.LocationUncertainty.Y = CShort(Math.Min(tbpBotPose.LocationUncertainty.Y, ftnInchesToMapUnits(20)))
            tbpPoseByMultipleLM.OrientationUncertainty = CShort(Math.Min(tbpBotPose.OrientationUncertainty, 25))

            'SEARCH FOR BEST FIT
            tbpPoseByMultipleLM = ftnPoseFromMultipleLM_Search(tirMostRecognizedLandMark1, tirMostRecognizedLandMark2, sngLM1ToLM2Angle, tbpPoseByMultipleLM)
            tbpPoseByMultipleLM = ftnMinPoseUncertainty(tbpPoseByMultipleLM)
            tbpPoseByMultipleLM = ftnValidatePose(tbpPoseByMultipleLM, tbpBotPose, boolValidLocation)
        End If

        ' Whenever the first attempt failed, the second attempt's pose is returned, whether or not
        ' it passed.
        Return tbpPoseByMultipleLM

    End Function
    ''' <summary>
    ''' Steps the heading one degree at a time across plus or minus OrientationUncertainty of the
    ''' reference pose. Each heading places the robot on landmark 1's range circle; candidates
    ''' passing all checks set the returned heading, its uncertainty and the location spread.
    ''' </summary>
    Function ftnPoseFromMultipleLM_Search(ByVal tirMostRecognizedLandMark1 As typeImageRecognized, ByVal tirMostRecognizedLandMark2 As typeImageRecognized, ByVal sngLM1ToLM2Angle As Single, ByVal tbpReferencePose As typeBotPose) As typeBotPose

        Dim boolPoseFound As Boolean = False
        Dim tmcTempBotLocation As typeMapCoordinate   'TEMPORARY LOCATION COORDINATE
        Dim tlmFirstLandMark As typeLandMark = tlmLandMarkArray(tirMostRecognizedLandMark1.intNumber)
        Dim tlmSecondLandMark As typeLandMark = tlmLandMarkArray(tirMostRecognizedLandMark2.intNumber)

        On Error Resume Next

        Dim intMaxValidMapX, intMaxValidMapY, intMinValidMapX, intMinValidMapY As Integer
        Dim sngStartingAngle, sngEndingAngle, sngTempAngle As Single
        Dim sngLM1ToBotAngle As Single  'THIS IS THE BOT BEARING TO LM IN RADIANS
        Dim tbpReturnPose As typeBotPose = tbpReferencePose

        subDoEventsIfMainThread()

        ' Extents start inverted so the first accepted cell sets both minimum and maximum.
        intMaxValidMapX = 0
        intMaxValidMapY = 0
        intMinValidMapX = 50000
        intMinValidMapY = 50000



        'SETUP A LOOP TO SPIN ROBOT AROUND IN 1 DEGREE STEPS AND DRAW A CIRCLE IF IN VALID LOCATION
        'CLOSE LOOP IF FILTERING IS LOOKING FOR MULTIPLE VALID CIRCLES (OTHERWISE MAKE IT GO ONCE AROUND)

        If ftnOrientationPointsRight(tbpReferencePose.Orientation) Then

            ' Headings pointing right are stepped in signed form so a window around 0 degrees is
            ' one continuous range; each step is converted back with ftnConvertTo360 before use.
            sngEndingAngle = ftnConvertTo180(CShort(tbpReferencePose.Orientation + tbpReferencePose.OrientationUncertainty))
            sngStartingAngle = ftnConvertTo180(CShort(tbpReferencePose.Orientation - tbpReferencePose.OrientationUncertainty))

            For sngTempAngle = CShort(ftnConvertTo180(tbpReferencePose.Orientation) - tbpReferencePose.OrientationUncertainty) To CShort(ftnConvertTo180(tbpReferencePose.Orientation) + tbpReferencePose.OrientationUncertainty)
                sngLM1ToBotAngle = ftnLMtoBotAngle(tirMostRecognizedLandMark1, ftnConvertTo360(sngTempAngle))   'TOP LANDMARK IS THE REFERENCE LANDMARK
                ' A candidate is kept when it lies within the reference pose, sees the landmarks
                ' about sngLM1ToLM2Angle apart, and passes ftnLocationValidForLM. And evaluates
                ' all three even after one has failed.
                tmcTempBotLocation = ftnLocationFromLocation(tlmFirstLandMark.LandMarkLocation, sngLM1ToBotAngle, tirMostRecognizedLandMark1.Range)

                'DOES THIS CIRCLE AGREE WITH THE MULTPLE LANDMARK CIRCLE DISTANCE
                If ftnLocationWithinPose(tmcTempBotLocation, tbpReferencePose) And ftnCheckMultipleLmAngle(tirMostRecognizedLandMark1, tirMostRecognizedLandMark2, tmcTempBotLocation, sngLM1ToLM2Angle) And ftnLocationValidForLM(tmcTempBotLocation, tlmFirstLandMark, tbpReferencePose) Then

                    'A POSSIBLE POSE WAS FOUND
                    boolPoseFound = True

                    'DRAW THE CIRCLE
                    subDrawSmallPurpleCircle(tmcTempBotLocation)

                    'ORIENTATION VISIT CHECKER
                    If sngTempAngle < sngEndingAngle Then sngEndingAngle = sngTempAngle
                    ' sngEndingAngle ends up as the lowest accepted heading and sngStartingAngle
                    ' as the highest.
                    If sngTempAngle > sngStartingAngle Then sngStartingAngle = sngTempAngle

                    ' Only candidates on a cell not equal to 255 widen the location extents;
                    ' others still count toward the heading range.
                    If byteNavigationMap(tmcTempBotLocation.X, tmcTempBotLocation.Y) <> 255 Then

                        'LOCATION UNCERTAINTY VISIT CHECKER
                        ' 80% of the time it is faster to not do these checks
                        If tmcTempBotLocation.X > intMaxValidMapX Then intMaxValidMapX = tmcTempBotLocation.X
                        If tmcTempBotLocation.Y > intMaxValidMapY Then intMaxValidMapY = tmcTempBotLocation.Y
                        If tmcTempBotLocation.X < intMinValidMapX Then intMinValidMapX = tmcTempBotLocation.X
                        If tmcTempBotLocation.Y < intMinValidMapY Then intMinValidMapY = tmcTempBotLocation.Y
                    End If

                End If
            Next
        Else

            ' Otherwise the window is stepped in 0 to 360 form without conversion.
            sngEndingAngle = ftnConvertTo360(CShort(tbpReferencePose.Orientation + tbpReferencePose.OrientationUncertainty))
            sngStartingAngle = ftnConvertTo360(CShort(tbpReferencePose.Orientation - tbpReferencePose.OrientationUncertainty))

            For sngTempAngle = CShort(tbpReferencePose.Orientation - tbpReferencePose.OrientationUncertainty) To CShort(tbpReferencePose.Orientation + tbpReferencePose.OrientationUncertainty)
                sngLM1ToBotAngle = ftnLMtoBotAngle(tirMostRecognizedLandMark1, sngTempAngle)   'TOP LANDMARK IS THE REFERENCE LANDMARK
                tmcTempBotLocation = ftnLocationFromLocation(tlmFirstLandMark.LandMarkLocation, sngLM1ToBotAngle, tirMostRecognizedLandMark1.Range)

                'DOES THIS CIRCLE AGREE WITH THE MULTPLE LANDMARK CIRCLE DISTANCE
                If ftnLocationWithinPose(tmcTempBotLocation, tbpReferencePose) And ftnCheckMultipleLmAngle(tirMostRecognizedLandMark1, tirMostRecognizedLandMark2, tmcTempBotLocation, sngLM1ToLM2Angle) And ftnLocationValidForLM(tmcTempBotLocation, tlmFirstLandMark, tbpReferencePose) Then

                    'A POSSIBLE POSE WAS FOUND
                    boolPoseFound = True

                    'DRAW THE CIRCLE
                    subDrawSmallPurpleCircle(tmcTempBotLocation)

                    'ORIENTATION VISIT CHECKER
                    If sngTempAngle < sngEndingAngle Then sngEndingAngle = sngTempAngle
                    If sngTempAngle > sngStartingAngle Then sngStartingAngle = sngTempAngle

                    ' This branch tests boolOccupiedCell where the signed branch reads
                    ' byteNavigationMap.
                    If boolOccupiedCell(intBestParticle, tmcTempBotLocation.X, tmcTempBotLocation.Y) = False Then

                        'LOCATION UNCERTAINTY VISIT CHECKER
                        ' 80% of the time it is faster to not do these checks
                        If tmcTempBotLocation.X > intMaxValidMapX Then intMaxValidMapX = tmcTempBotLocation.X
                        If tmcTempBotLocation.Y > intMaxValidMapY Then intMaxValidMapY = tmcTempBotLocation.Y
                        If tmcTempBotLocation.X < intMinValidMapX Then intMinValidMapX = tmcTempBotLocation.X
                        If tmcTempBotLocation.Y < intMinValidMapY Then intMinValidMapY = tmcTempBotLocation.Y
                    End If

                End If
            Next
        End If

        ' With no accepted candidate the reference pose is returned unchanged.
        If boolPoseFound Then

            'ADJUST POSE FOR USE OF MULTIPLE LMS
            tbpReturnPose.OrientationUncertainty = CShort(Math.Abs(sngStartingAngle - sngEndingAngle) \ 2)
            ' Heading is the centre of the accepted range. Example: accepted 80 to 90 gives
            ' uncertainty 5 and heading 85.
            tbpReturnPose.Orientation = CShort(ftnConvertTo360(sngEndingAngle + tbpReturnPose.OrientationUncertainty))

            ' Capped only after centring, so the centre still reflects the full accepted range.
            If tbpReturnPose.OrientationUncertainty > 20 Then tbpReturnPose.OrientationUncertainty = 20
            ' Half the spread of accepted cells: X from 100 to 140 gives 20.
            tbpReturnPose.LocationUncertainty.X = CShort((intMaxValidMapX - intMinValidMapX) \ 2)
            tbpReturnPose.LocationUncertainty.Y = CShort((intMaxValidMapY - intMinValidMapY) \ 2)

            tbpReturnPose = ftnMinPoseUncertainty(tbpReturnPose)

            'SETTING THE TEMP LOCATION TO REFLECT THE IDEAL POSE SO POINT DRAWN COINCIDES WITH BOT
            sngLM1ToBotAngle = ftnLMtoBotAngle(tirMostRecognizedLandMark1, tbpReturnPose.Orientation)   'TOP LANDMARK IS THE REFERENCE LANDMARK
            ' Location is recomputed on landmark 1's circle at the central heading, not averaged
            ' from candidates.
            tbpReturnPose.Location = ftnLocationFromLocation(tlmFirstLandMark.LandMarkLocation, sngLM1ToBotAngle, tirMostRecognizedLandMark1.Range)

            'RETURNING AVERAGE OF VALID POSES
            tbpReturnPose = ftnValidatePose(tbpReturnPose, tbpReferencePose, boolPoseFound)

        End If


        Return tbpReturnPose
    End Function

    ''' <summary>
    ''' True when the landmarks, seen from the candidate, lie within 10 of the expected separation
    ''' angle.
    ''' </summary>
    Private Function ftnCheckMultipleLmAngle(ByVal tirMostRecognizedLandMark1 As typeImageRecognized, ByVal tirMostRecognizedLandMark2 As typeImageRecognized, ByVal tmcCandidateLocation As typeMapCoordinate, ByVal sngExpectedAngle As Single) As Boolean

        On Error Resume Next

        Dim sngBotToLandMark1bearing As Single
        Dim sngBotToLandMark2bearing As Single
        Dim sngCandidateLM1ToLM2Angle As Single

        sngBotToLandMark1bearing = ftnP1ToP2Angle(tmcCandidateLocation, tlmLandMarkArray(tirMostRecognizedLandMark1.intNumber).LandMarkLocation)
        sngBotToLandMark2bearing = ftnP1ToP2Angle(tmcCandidateLocation, tlmLandMarkArray(tirMostRecognizedLandMark2.intNumber).LandMarkLocation)

        ' Absolute value, so the order of the two landmarks does not matter.
        sngCandidateLM1ToLM2Angle = Math.Abs(ftnAngleDifference(sngBotToLandMark1bearing, sngBotToLandMark2bearing))

        Return ftnAnglesWithinUncertainty(sngExpectedAngle, sngCandidateLM1ToLM2Angle, 10)

    End Function

End Module
End Namespace
