Namespace TorreRio
Module modLocalizeChecks
  ''' <summary>
  ''' Accepts a candidate bot-centre position only when three checks pass: it lies inside the
  ''' reference pose's uncertainty box, it is not in or near a wall, and it lies inside the
  ''' landmark's valid region. The result is drawn as a lime (fit) or red (no fit) circle, but only
  ''' while the bot is stopped or verbose logging is on.
  ''' </summary>
  Public Function ftnLocationValidForLM(ByVal tmcPossibleLocation As typeMapCoordinate, ByVal LandMark As typeLandMark, ByVal tbpReferencePose As typeBotPose) As Boolean
    ' Assumes that tmcPossibleLocation is the location of the center of the bot and NOT the location of the bot's lidar
    Dim boolGoodFit As Boolean

    ' From here on, every check and every drawn circle uses the value returned by
    ' ftnCheckMapArrayLimits, not the caller's raw coordinate.
    tmcPossibleLocation = modUtilities.ftnCheckMapArrayLimits(tmcPossibleLocation)

    ' VB And does not short-circuit, so all three checks run every time, including the map lookup
    ' in ftnInWall.
    If (ftnLocationWithinPose(tmcPossibleLocation, tbpReferencePose) = True _
            And ftnInWall(tmcPossibleLocation) = False _
            And ftnLocationWithinLMValidRegion(tmcPossibleLocation, LandMark) = True) Then
      boolGoodFit = True

      ' If Bot is moving, don't draw to screen
      If (boolBotIsMoving = False) Or (boolVerboseLogFile = True) Then
        modMapDraw.subDrawSmallLimeCircle(tmcPossibleLocation)
      End If
    Else
      boolGoodFit = False
      ' If Bot is moving, don't draw to screen
      If (boolBotIsMoving = False) Or (boolVerboseLogFile = True) Then
        modMapDraw.subDrawSmallRedCircle(tmcPossibleLocation)
      End If

    End If

    Return boolGoodFit
  End Function

  ''' <summary>
  ''' Same three-way test as ftnLocationValidForLM, with two differences: it tests boolOccupiedCell
  ''' instead of the wall-distance threshold, and it never draws.
  ''' </summary>
  Public Function ftnLocationOKForLM(ByVal tmcPossibleLocation As typeMapCoordinate, ByVal tlmLandMark As typeLandMark, ByVal tbpReferencePose As typeBotPose) As Boolean
    ' Assumes that tmcPossibleLocation is the location of the center of the bot and NOT the location of the bot's lidar

    tmcPossibleLocation = modUtilities.ftnCheckMapArrayLimits(tmcPossibleLocation)

    If (ftnLocationWithinPose( _
                tmcPossibleLocation, tbpReferencePose) = True _
        And boolOccupiedCell(intBestParticle, tmcPossibleLocation.X, tmcPossibleLocation.Y) = False _
        And ftnLocationWithinLMValidRegion(tmcPossibleLocation, tlmLandMark) = True) Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Returns the candidate only if every check passes; any failure returns the reference pose
  ''' unchanged. boolValidLocation is set on every path.
  ''' </summary>
  Public Function ftnValidatePose(ByVal tbpCandidatePose As typeBotPose, ByVal tbpReferencePose As typeBotPose, ByRef boolValidLocation As Boolean) As typeBotPose

    ' This check must stay first. A candidate that ftnCheckMapArrayLimits would alter is rejected
    ' here, so ftnInWall is reached only with a location that passed through the limit check
    ' unchanged.
    If Not (ftnMapLocationsEqual(ftnCheckMapArrayLimits(tbpCandidatePose.Location), _
                             tbpCandidatePose.Location)) Then
      boolValidLocation = False
      Return tbpReferencePose

    ElseIf (ftnInWall(tbpCandidatePose.Location) = True) Then
      boolValidLocation = False
      Return tbpReferencePose

    ElseIf (ftnLocationWithinPose(tbpCandidatePose.Location, tbpReferencePose) = False) Then
      boolValidLocation = False
      Return tbpReferencePose

    ElseIf (ftnAnglesWithinUncertainty(tbpCandidatePose.Orientation, _
                             tbpReferencePose.Orientation, _
                             tbpReferencePose.OrientationUncertainty) = False) Then
      boolValidLocation = False
      Return tbpReferencePose

    Else
      boolValidLocation = True
      Return tbpCandidatePose
    End If

  End Function

  ''' <summary>
  ''' Overlap test on the global tbpBotPose with inclusive edges. Example: X=100, uncertainty 10,
  ''' region X=105, width 20 gives 110 &gt;= 105 and 90 &lt;= 125, so the X ranges overlap.
  ''' </summary>
  Public Function ftnBotWithinLMValidRegion(ByVal LandMark As typeLandMark) As Boolean
    If (tbpBotPose.Location.X + tbpBotPose.LocationUncertainty.X >= LandMark.LandMarkValidRegion.X _
        And tbpBotPose.Location.X - tbpBotPose.LocationUncertainty.X <= LandMark.LandMarkValidRegion.X + LandMark.LandMarkValidRegion.Width _
       And tbpBotPose.Location.Y + tbpBotPose.LocationUncertainty.Y >= LandMark.LandMarkValidRegion.Y _
        And tbpBotPose.Location.Y - tbpBotPose.LocationUncertainty.Y <= LandMark.LandMarkValidRegion.Y + LandMark.LandMarkValidRegion.Height) Then
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Uses a rectangle, not a circle, with inclusive bounds. Orientation is ignored.
  ''' </summary>
  Public Function ftnLocationWithinPose(ByVal tmcPossibleLocation As typeMapCoordinate, ByVal tbpReferencePose As typeBotPose) As Boolean
    ' Takes the Reference Pose, which includes the bot's location, orientation, and uncertainty
    ' Then determines if the the possible location is within that reference pose.
    ' This only looks at Location, not Orientation
    ' All units are assumed to be in map coordinates
    ' tmcPossibleLocation assumes that this location is the same as the location of the LF.  

    Dim boolLocationInsidePose As Boolean

    ' Example: reference X=50 with uncertainty 5 accepts any X from 45 to 55.
    If Math.Abs(tmcPossibleLocation.X - tbpReferencePose.Location.X) <= tbpReferencePose.LocationUncertainty.X And _
       Math.Abs(tmcPossibleLocation.Y - tbpReferencePose.Location.Y) <= tbpReferencePose.LocationUncertainty.Y Then
      boolLocationInsidePose = True
    Else
      boolLocationInsidePose = False
    End If
    Return boolLocationInsidePose
  End Function

  ''' <summary>
  ''' Point-in-rectangle test with both edges included, so X may run from region X to X+Width.
  ''' </summary>
  Public Function ftnLocationWithinLMValidRegion(ByVal tmcPossibleLocation As typeMapCoordinate, ByVal LandMark As typeLandMark) As Boolean

    If (tmcPossibleLocation.X >= LandMark.LandMarkValidRegion.X And _
        tmcPossibleLocation.X <= LandMark.LandMarkValidRegion.X + LandMark.LandMarkValidRegion.Width And _
        tmcPossibleLocation.Y >= LandMark.LandMarkValidRegion.Y And _
        tmcPossibleLocation.Y <= LandMark.LandMarkValidRegion.Y + LandMark.LandMarkValidRegion.Height) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Same overlap test as ftnBotWithinLMValidRegion, applied to the given pose instead of the
  ''' global bot pose.
  ''' </summary>
  Public Function ftnPoseWithinLMValidRegion(ByVal tmcPossiblePose As typeBotPose, ByVal LandMark As typeLandMark) As Boolean

    If (tmcPossiblePose.Location.X + tmcPossiblePose.LocationUncertainty.X >= LandMark.LandMarkValidRegion.X _
        And tmcPossiblePose.Location.X - tmcPossiblePose.LocationUncertainty.X <= LandMark.LandMarkValidRegion.X + LandMark.LandMarkValidRegion.Width _
       And tmcPossiblePose.Location.Y + tmcPossiblePose.LocationUncertainty.Y >= LandMark.LandMarkValidRegion.Y _
        And tmcPossiblePose.Location.Y - tmcPossiblePose.LocationUncertainty.Y <= LandMark.LandMarkValidRegion.Y + LandMark.LandMarkValidRegion.Height) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Compares two angles, each passed through ftnConvertTo360: the map bearing from the global bot
  ''' location to the landmark, and the bot heading plus the measured relative angle. The tolerance
  ''' is the bot's own OrientationUncertainty.
  ''' </summary>
  Public Function ftnBotToLMAngleCheck(ByVal LandMarkDetails As typeLandMark, ByVal sngBottoLMRelativeAngle As Single) As Boolean
    ' Determines whether the relative orientations between the bot and the landmark are correct.
    Dim sngLandMarkAngle As Single
    Dim boolAngleChkResult As Boolean
    Dim sngBotMeasuredAngle As Single

    sngLandMarkAngle = modUtilities.ftnConvertTo360(ftnBotToLMAngle(LandMarkDetails))
    sngBotMeasuredAngle = modUtilities.ftnConvertTo360(tbpBotPose.Orientation + sngBottoLMRelativeAngle)

    boolAngleChkResult = modUtilities.ftnAnglesWithinUncertainty(sngLandMarkAngle, sngBotMeasuredAngle, tbpBotPose.OrientationUncertainty)

    ' Logs only mismatches, and only when verbose logging is on.
    If (boolAngleChkResult = False And boolVerboseLogFile = True) Then
      frmDebug.subWriteLogs(Color.Violet, "    Angle to LM is wrong: ")
      frmDebug.subWriteLogs(Color.Violet, "          Measured Angle: " & sngBotMeasuredAngle & " degrees ")
      frmDebug.subWriteLogs(Color.Violet, "          Expected angle: " & sngLandMarkAngle & _
                            " +/- " & CInt(tbpBotPose.OrientationUncertainty) & " degrees")
    End If
    Return boolAngleChkResult
  End Function

  ''' <summary>
  ''' Always measures from the global tbpBotPose, never from a candidate location.
  ''' </summary>
  Public Function ftnBotToLMAngle(ByVal tlmLandMarkDetails As typeLandMark) As Single
    ' Measure the angle from the bot to the visible landmark, in degrees

    Dim sngAngleFromBottoLM As Single

    sngAngleFromBottoLM = modUtilities.ftnP1ToP2Angle(tbpBotPose.Location, tlmLandMarkDetails.LandMarkLocation)

    Return sngAngleFromBottoLM
  End Function

  Public Function ftnInWall(ByVal tmcPossibleLocation As typeMapCoordinate) As Boolean
    ' Returns true if the possible location is actually inside (or too close to) a wall 

    Dim boolInWall As Boolean

    ' A cell value at or above the threshold counts as in-wall, so the no-go band around walls is
    ' rejected too. The map is indexed directly, so callers must keep coordinates within the
    ' array.
    If (byteNavigationMap(tmcPossibleLocation.X, tmcPossibleLocation.Y) >= byteNoGoNearWallSpaceThreshold) _
        Then
      boolInWall = True
    Else
      boolInWall = False
    End If
    Return boolInWall
  End Function
End Module
End Namespace
