Namespace TorreRio
Module modLocalizeLost
  ''' <summary>
  ''' Escalating search for the bot's position. The orientation and location uncertainties widen
  ''' stage by stage: 60 degrees with 40 inches, then 140 degrees with 65 inches, then 170 degrees
  ''' with a wider box. Each later stage runs only if the pose is still lost and neither stop nor
  ''' shutdown is set.
  ''' </summary>
  Public Function ftnLostRecoveryTop(ByVal tbpEstimatedPose As typeBotPose, _
                              ByVal tbpTargetPose As typeBotPose) As typeBotPose
    ' Call this routine to check whether the bot is lost or not.
    ' Tries to turn in place to obtain clear shots at features, first with a
    ' small search area and then with larger ones.  If that fails,
    ' then assume that the bot is really lost.

    Try

      ' If the bot is not lost, the estimated pose is returned unchanged.
      ftnLostRecoveryTop = tbpEstimatedPose

      If ftnIAmLost(tbpEstimatedPose) = True _
        And boolStop = False _
        And boolShutDown = False Then

        '**********************************************
        ' Start by trying to get unlost with reduced search area for the bot
        ' See whether we can identify the current location of the bot by turning in place and looking
        ftnLostRecoveryTop.OrientationUncertainty = 60
        ' Every stage's uncertainties exceed the ftnIAmLost limits, so each stage enters the
        ' search loop in ftnLostRecovery. Only localization that shrinks them ends the search.
        ftnLostRecoveryTop.LocationUncertainty.X = CShort(sngfortyInches / sngGridSize)
        ' The search box is square, with Y copied from X.
        ftnLostRecoveryTop.LocationUncertainty.Y = ftnLostRecoveryTop.LocationUncertainty.X


        ftnLostRecoveryTop = ftnLostRecovery(ftnLostRecoveryTop)

        If ftnIAmLost(ftnLostRecoveryTop) = True _
            And boolStop = False _
            And boolShutDown = False Then
          ' We tried to find the bot with a reduced scope and failed

          ' **********************************************
          ' Try Again with a larger search area
          modUtilities.subWait(1500)
          ftnLostRecoveryTop.OrientationUncertainty = 140
          ftnLostRecoveryTop.LocationUncertainty.X = CShort(sngSixtyFiveInches / sngGridSize)
          ftnLostRecoveryTop.LocationUncertainty.Y = ftnLostRecoveryTop.LocationUncertainty.X

          ftnLostRecoveryTop = ftnLostRecovery(ftnLostRecoveryTop)

        End If

        If ftnIAmLost(ftnLostRecoveryTop) = True _
            And boolStop = False _
            And boolShutDown = False Then
          ' We tried to find the bot with a larger scope and failed

          ' **********************************************
          ' Try Again with an even larger search area
          modUtilities.subWait(1500)
          ftnLostRecoveryTop.OrientationUncertainty = 170
          ftnLostRecoveryTop.LocationUncertainty.X = CShort(ftnInchesToMapUnits(120) / sngGridSize)
          ftnLostRecoveryTop.LocationUncertainty.Y = ftnLostRecoveryTop.LocationUncertainty.X

          ftnLostRecoveryTop = ftnLostRecovery(ftnLostRecoveryTop)

        End If

        If ftnIAmLost(ftnLostRecoveryTop) = True _
              And boolStop = False _
              And boolShutDown = False Then
          ' We finally have given up and still can't figure out where we are.
          frmDebug.subWriteLogs(Color.Red, intDrivingSequenceNumber & " : HELP!  I'm lost - ")
          strStatusDriving = intDrivingSequenceNumber & " : HELP!  I'm lost -"
          If boolStop = False Then
            ftnSendCommand("play phrase 'I give up'")
          End If
          frmTorreRioTop.subUpdateStatusLine()
        Else
          If boolStop = False Then
            ftnSendCommand("play phraseA 'Ok. I know where I am.'")
          End If
        End If

      End If

    Catch ex As Exception

      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLostRecoveryTop")

    End Try

  End Function

  ''' <summary>
  ''' Lost means any of the following: the pose uncertainty factor is over 1200, the orientation
  ''' uncertainty is over 40 degrees, or the summed X+Y location uncertainty converts to over 50.
  ''' SLAM mode is never lost.
  ''' </summary>
  Public Function ftnIAmLost(ByVal tbpEstimatedPose As typeBotPose) As Boolean
    ' Determine if I am lost based on the amount of uncertainty in my 
    ' current estimated pose.
    ' If I am lost return true, else return false

    Dim boolAmILost As Boolean = False

    If boolSlam = True Then
      ' never get lost in SLAM, always think that you know where you are.
      Return False
    End If

    If (ftnPoseUncertaintyFactor(tbpEstimatedPose) > 1200 _
          Or tbpEstimatedPose.OrientationUncertainty > 40 _
          Or ftnMapUnitsToInches(tbpEstimatedPose.LocationUncertainty.X + _
                                 tbpEstimatedPose.LocationUncertainty.Y) * sngGridSize > 50) Then
      boolAmILost = True

    Else
      boolAmILost = False
    End If

    Return boolAmILost
  End Function

  ''' <summary>
  ''' Look, then turn if still lost, repeated at most intNumberOfTurns times. The loop stops early
  ''' once a look leaves the pose no longer lost, or when boolStop is set.
  ''' </summary>
  Private Function ftnLostRecovery(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose
    Dim intNumberOfTurns, intTurnNum As Short
    Dim intTurnAngle As Short


    Try
      ftnLostRecovery = tbpEstimatedPose

      ' Holds the estimate for the compass step. Before each look it is overwritten with the
      ' current pose.
      tbpTargetPoseGlobal = ftnLostRecovery

      ' Assume that the Kinect has a field of view of 60 degrees.  So we need 6 turns to complete a 360 degree look
      If (boolKinectConnected = True) Then

        ' Swing on 60 degree turns since the Kinect has that much FOV
        intNumberOfTurns = 6
        ' 60 degree turns
        intTurnAngle = 60

      Else   ' Webcam
        ' Swing on webcam FOV turns since the webcam has a reduced FOV
        ' compared to Kinect
        intNumberOfTurns = CShort(360 / sngCameraFOV)
        ' The webcam turn count is 360/FOV rounded. Example: a FOV of 45 gives 8 turns of 45
        ' degrees.
        intTurnAngle = sngCameraFOV
      End If

      ' Remember my current starting location
      Dim tbpLocalStartingPose As typeBotPose
      tbpLocalStartingPose = tbpEstimatedPose

      ' Let the auto localise code know that a new pose is ok to use each time
      ' auto localise returns.
      ' boolPoseConfirmedAfterCollision = True is tested in ftnLocalize_Top to insure that the pose that is returned
      '    by auto localize is used and is not over ridden by ftnSetLocalizationPoseForImage
      '    This is similar to what happens with a collision.
      boolPoseConfirmedAfterCollision = True


      ' Tell the bot and the operator what we are doing.
      modIF_BotTop.ftnSendCommand("play phraseA 'i am lost'")   ' BotSound
      frmDebug.subWriteLogs(Color.Red, "@@@@@@@@@@@@@@@@ I'm lost, Attempting recovery........@@@@@@@@@@@@@@@@@@ ")

      ' First, try localizing by checking the compass heading
      ftnLostRecovery = frmCompass.ftnLocalizeUsingCompass(tbpEstimatedPose, tbpTargetPoseGlobal)

      ' Reset the orientation uncertainty to the value just before we started looking
      ' for objects waypoints
      ftnLostRecovery = ftnGetUnStuck(ftnLostRecovery, "Fwd")
      ' Puts the stage's orientation uncertainty back, so the search loop starts from it whatever
      ' the compass and unstuck steps returned.
      ftnLostRecovery.OrientationUncertainty = tbpEstimatedPose.OrientationUncertainty


      ' Swing around looking until the bot is no longer lost
      intTurnNum = 0
      ' boolShutDown is not tested here, only boolStop.
      Do While ftnIAmLost(ftnLostRecovery) = True _
                      And intTurnNum < intNumberOfTurns _
                      And boolStop = False

        ' Restore the starting uncertainties
        ftnLostRecovery.LocationUncertainty = tbpEstimatedPose.LocationUncertainty
        ftnLostRecovery.OrientationUncertainty = tbpEstimatedPose.OrientationUncertainty
        'save TargetPose
        tbpTargetPoseGlobal = ftnLostRecovery
        ' Force the bot to localise for current location
        ' with the reduced uncertainties.
        modUtilities.subDoEventsIfMainThread()


        ' First draw the current estimated pose, predicted pose, 
        ' and target pose to the screen.
        frmTorreRioTop.subGuiUpdate()

        ' Now try to localize
        ftnLostRecovery = ftnLocalize_Top(ftnLostRecovery)

        ' Then try to refine the localization
        ftnLostRecovery = ftnRefineLocalization(ftnLostRecovery)

        ' If the pose is still lost, then turn the bot by the turn angle and try again.
        If ftnIAmLost(ftnLostRecovery) Then

          ' The next heading is the current heading plus one camera field of view.
          tbpTargetPoseGlobal.Orientation = ftnConvertTo360(ftnLostRecovery.Orientation + intTurnAngle)

          '*************************************************
          ftnLostRecovery = ftnBotTurn(ftnLostRecovery, False, tbpTargetPoseGlobal)
          '*************************************************

          modUtilities.subWait(500)
          If ftnAmIStuck(ftnLostRecovery, "Turn", intTurnAngle, tbpLocalStartingPose) Then
            ' The bot got stuck, call unstuck logic

            ftnLostRecovery = ftnGetUnStuck(ftnLostRecovery, "Turn")

          End If

          If ftnCheckForCollision() = True Then

            ' back up from collision
            ftnLostRecovery = ftnCollisionRecovery(ftnLostRecovery)

          End If

          ' The counter advances only after a turn, that is, only when a look left the pose still
          ' lost.
          intTurnNum += 1
        End If
      Loop

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnLostRecovery")
    End Try

  End Function

  ''' <summary>
  ''' Up to three localize passes. Each pass runs only while the orientation uncertainty is strictly
  ''' between 20 and 55. Outside that window, or with no visual recognizer, the pose is returned
  ''' unchanged.
  ''' </summary>
  Public Function ftnRefineLocalization(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose
    ' When the bot is lost with a moderate uncertainty around it (20 < OrientationUncertainty < 55)
    ' then try localizing to get help backing out of the uncertainty that the bot currently has.

    Try

      ftnRefineLocalization = tbpEstimatedPose

      ' Try localizing if a visual recognizer is available
      If ftnVisualRecognizerEnabled() = True _
          And boolStop = False Then

        Dim idx As Integer

        For idx = 1 To 3

          ' The first lost-recovery stage starts at 60 degrees, which is above this window, so
          ' refinement applies only once ftnLocalize_Top has brought the orientation uncertainty
          ' below 55.
          If ftnRefineLocalization.OrientationUncertainty > 20 _
              And ftnRefineLocalization.OrientationUncertainty < 55 _
              And boolStop = False Then
            ' try to refine knowledge by localizing up to 3 times to reduce the uncertainty
            modUtilities.subDoEventsIfMainThread()

            ftnRefineLocalization = ftnLocalize_Top(ftnRefineLocalization)
            frmDebug.subWritePoseIfVerbose(" ftnLostRecovery - Refinement :  Bot Pose after Localization", ftnRefineLocalization)
            frmTorreRioTop.subGuiUpdate()
          End If

        Next

      End If

    Catch ex As Exception
      frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnRefineLocalization")
    End Try

    Return ftnRefineLocalization
  End Function
End Module
End Namespace
