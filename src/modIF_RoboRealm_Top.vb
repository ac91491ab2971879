Namespace TorreRio
Module modIF_RoboRealm_Top
    ''---------------------------------------------------------------------------------
    ''Process Roborealm commands from Visual Basic
    ''2011 03 25
    ''---------------------------------------------------------------------------------
    Public Function ftnRoboRealmCommand(ByRef strCommand As String) As String
        ''---------------------------------------------------------------------------------
        ''Dispatch Roborealm commands to the correct command processor Function like "move 1000 2500 9999"
        ''---------------------------------------------------------------------------------
        Dim strParsedText() As String
        Dim strReturn As String = ""

        Try
            ''split the command into words
            strParsedText = strCommand.Split(" ")

            ' When movement is simulated, only "play" is dispatched and every other command
            ' replies "". Split always returns at least one element, so word 0 exists.
            If Not boolSimulatedMovement _
               Or strParsedText(0) = "play" Then ''play/say phrase is not simulated.
                Select Case strParsedText(0)
                    Case Is = "move"
                        ' While boolStop is set, a move is ignored and the reply is "" rather than
                        ' "OK".
                        If Not boolStop Then strReturn = ftnMoveCommand(strParsedText, strCommand)

                    Case Is = "battery"
                        strReturn = ftnGetBattery(strParsedText, strCommand)

                    Case Is = "input"
                        ' UBound above 0 means there are at least two words, so word 1 can be
                        ' read.
                        If UBound(strParsedText) > 0 Then ''We received at least 2 command words like "input digital 4"
                            Select Case strParsedText(1)
                                Case Is = "analog"
                                    strReturn = ftnGetAnalog(strParsedText, strCommand)

                                Case Is = "digital"
                                    ' ftnGetDigital returns a Byte, so the reply is its number as
                                    ' text. The "&Hff" string converts to 255, which reads as
                                    ' "255".
                                    strReturn = ftnGetDigital()
                            End Select
                        End If

                    Case Is = "play" ''say phrase produces the same result.
                        strReturn = ftnSpeak(strCommand)

                    Case Is = "pose"
                        strReturn = ftnGetPose(strParsedText)

                    Case Is = "moving"
                        strReturn = ftnMoving()

                    Case Is = "bumper"
                        strReturn = ftnGetBumper(strParsedText, strCommand)

                    Case Is = "set"
                        strReturn = ftnSet(strParsedText, strCommand)

                    Case Is = "stop"
                        strReturn = ftnStop(strParsedText, strCommand)

                    ' Unknown words are forwarded with the full original text, so any variable
                    ' name reaches ftnTransmitRR unchanged.
                    Case Else
                        ''Read any other variable from roborealm.
                        strReturn = ftnTransmitRR(strCommand, "", 0)
                End Select
            End If

        Catch ex As Exception
            ' After an exception the reply is whatever strReturn held, which is "" unless a
            ' handler had already returned.
            frmDebug.subWriteLogs(" EXCEPTION in ftnRoboRealmCommand " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
        End Try

        Return strReturn
    End Function
    Public Function ftnMoving() As String
        ''---------------------------------------------------------------------------------
        ''BotIsMoving as calculated by the Altera FPGA. 
        ''---------------------------------------------------------------------------------
        Try
            ' The reply must be exactly "True" or "False".
            If tmiMoveInfo.boolBotIsMoving Then
                Return "True"
            Else
                Return "False"
            End If

        Catch ex As Exception
            ''If the value returned is not True nor False, RR will close the Program so force a value here
            ftnMoving = "False"
            frmDebug.subWriteLogs(" EXCEPTION in ftnMoving " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
        End Try
    End Function
    Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String
        ''---------------------------------------------------------------------------------
        ''2011 02 07
        ''---------------------------------------------------------------------------------
        Const forwards = 1
        Const backwards = 2
        Const straight = 1
        Const rightTurn = 2
        Const leftTurn = 3
        Const LARGE_NUMBER = 99999
        ' Initialised to "OK", so the reply stays "OK" even when parsing or the move throws; the
        ' move info is then reset to not moving.
        Dim strReturn As String = "OK"
        Dim boolCurrentlyMoving As Boolean
        Dim dblDistanceToMoveMM As Single

        Try

            ''Return OK immediately (but set boolBotIsMoving correctly.
            ''objBotIsMoving is an object returned by a call to RoboRealm.
            boolCurrentlyMoving = tmiMoveInfo.boolBotIsMoving

            ''---------------------------------------------------------------------------------
            ''Get the distance of the next move in MM 
            ''2011 03 24
            ''---------------------------------------------------------------------------------
            If tomTypeOfMovePlanned = TypeOfMove.CURVE Then
                ' The curve distance is the hypotenuse of words 2 and 4 divided by the cosine of
                ' its own angle, so it equals (a²+b²)/a. Example: a=3000, b=4000 gives 5000 /
                ' cos(atan(4/3)) = 5000/0.6 = 8333.3 mm. These are Single values, so a zero in
                ' word 2 divides to infinity instead of throwing.
                dblDistanceToMoveMM = Math.Sqrt(CSng(Val(strParsedText(2))) ^ 2 + CSng(Val(strParsedText(4))) ^ 2) _
                                                  / Math.Cos(Math.Atan(CSng(Val(strParsedText(4))) / CSng(Val(strParsedText(2)))))
            Else
                ' Val reads only the leading number and gives 0 for a non-numeric word. A "move"
                ' with a single word throws here, and the exception is caught.
                dblDistanceToMoveMM = CSng(Val(strParsedText(1)))
            End If

            ''---------------------------------------------------------------------------------
            ''Start the Image Processing now, w/o waiting for the first command from VB.
            ''An image filter will send an "image" command with an update to VB.
            ''2011 03 24
            ''---------------------------------------------------------------------------------
            If boolEnableCourseCorrection Then subStartImageRecognition()

            ''---------------------------------------------------------------------------------
            ''Set move info to indicate the next move
            ''---------------------------------------------------------------------------------
            ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True)

            ''---------------------------------------------------------------------------------
            ''Update the position of the Bot in the game, assuming that the move will complete
            ''As planned. 
            ''---------------------------------------------------------------------------------
            ControlRRBot(dblDistanceToMoveMM, tmiMoveInfo.tomTypeOfMove)

            ''---------------------------------------------------------------------------------
            ''Reset move info to indicate the status after the move
            ''---------------------------------------------------------------------------------
            ftnSetMoveInfo(tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, False)

            ''---------------------------------------------------------------------------------
            ''Ensure that MoveCommandinProgress is false. 
            ''This flag is true after each move command is sent to RoboRealm. This means that VB has "owned the multiprossessing resource
            ''MoveCommandInProgress is set to False after the next "image" command is sent by Roborealm. 
            ''---------------------------------------------------------------------------------
            tmiMoveInfo.boolMoveCommandInProgress = False

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnMoveCommand " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
            ftnSetMoveInfo(tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, False)
        End Try

        Return strReturn
    End Function
    Private Function ftnGetPose(ByVal strParsedText() As String) As String
        ''---------------------------------------------------------------------------------
        ''Localize the Bot and return its pose
        ''This function receives an "image" command from RoboRealm, at which time it 
        ''localizes the Bot to its current TbpBotPose. This command (and handler) replaces
        ''the "Pose" command, which is unneeded. 
        ''The ftnLocalizeUsingDeadReconing Function will return a pose that is periodically updated,
        ''by about 5% with each "Image" command.
        ''2011 03 28
        ''---------------------------------------------------------------------------------
        Dim dblEstimatedPosition As typeBotPose
        ' Kept as the reply when localisation throws.
        Dim strReturn As String = "ERROR :"

        Try
            ''Let the Localize Function averager the pose estimate 
            dblEstimatedPosition = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)

            ' Reply format is "OK x y heading". CInt rounds the heading to even on .5, so 2.5
            ' gives 2. X and Y use the current culture's ToString, so a decimal comma can appear.
            strReturn = "OK " & dblEstimatedPosition.Location.X.ToString & " " & dblEstimatedPosition.Location.Y.ToString _
                             & " " & CInt(dblEstimatedPosition.Orientation)

            If boolDebugOdometry Then frmDebug.subWriteLogs("     ---------   ftnGetPose:  = " & strReturn)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetPose " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
        End Try
        Return strReturn
    End Function
    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String
        ''---------------------------------------------------------------------------------
        '' Commands from the Bumper sensor to observe are of the format set_variable -var bumper -value 6
        ''Value: indicates the Bumper Value:                             0 no load, no bumper activated
        ''                                                               1 load only
        ''                                                               2 left bumper ++ load
        ''                                                               3 left bumper only
        ''                                                               4 right bumper only
        ''                                                               5 right bumper only
        ''                                                               6 right bumper only
        ''                                                               7 no load; both bumper activated
        ''2011 03 16. New
        ''2011 03 18. Not using; Use only IR to detect obstacles.
        ''---------------------------------------------------------------------------------
        Const CurrentValueBumper As String = "7"
        Try

            ' The reply is always "7". Exit Function returns the value already assigned.
            ftnGetBumper = CurrentValueBumper

            Exit Function ''2011 03 18. Not using the Bump Sensor.

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetBumper " & ex.ToString)
        End Try
    End Function
    Private Function ftnStop(ByVal strParsedText() As String, ByVal strCommand As String) As String
        ''---------------------------------------------------------------------------------
        ''Stop the Bot
        ''Called at the beginning of setting up a move
        ''Stop will stop the Roborealm move pramg which sends a steady stream of "Move" commands to
        ''VB. Each time a move is begun, decides if obstacle is in the way. 
        ''2011 02 02
        ''---------------------------------------------------------------------------------
        Dim strReturn As String
        Try
            ''---------------------------------------------------------------------------------
            ''Set move info to indicate the move
            ''---------------------------------------------------------------------------------
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True)

            ''This stops any movement by the Bot
            ControlRRBot(0, TypeOfMove.FWD)
            ''The Bot can jerk when stopped by a force Function because the left and right encoder ticks are NOT the same,
            ''Namely, the sensors are not at the same distance from the wheels. The left side will advance before the right and this
            ''will cause a bump forward. This bump will cause a false obstacle to be detected when the move resumes. 

            strReturn = ""

            ''---------------------------------------------------------------------------------
            ''Set move info to indicate the move
            ''---------------------------------------------------------------------------------
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

            ''---------------------------------------------------------------------------------
            ''Ensure that MoveCommandinProgress is false. 
            ''This flag is true after each move command is sent to RoboRealm. This means that VB has "owned the multiprossessing resource
            ''MoveCommandInProgress is set to False after the next "image" command is sent by Roborealm. 
            ''---------------------------------------------------------------------------------
            tmiMoveInfo.boolMoveCommandInProgress = False

            ' The stop reply is always empty, on success and on failure.
            Return strReturn
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnStop " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
            Return "" ''Reset stitter for retry after error
        End Try
    End Function
    Private Function ftnSet(ByRef strParsedText() As String, ByRef strCommand As String) As String
        Try
            ' Set commands are accepted and always answered with "".
            Return ""
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSet " & ex.ToString)
            Return ""
        End Try
    End Function
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        ''---------------------------------------------------------------------------------
        ''Convert the value return by Roborealm to a voltate as follows
        '' A 100 index value is divided by 8 to make it comparable with an 8 bit value
        '' The 8 bit value at 0v is -25
        '' The 8 bit value at 12.5 is 102
        '' Displayed range: 11 v to 12.5 v in 1/4v resolution corresponds to index 0 to 7= 100
        ''Battery.bat is an Xbox battery that has a terminal voltage of 12 and nominal voltage of 12.5.
        ''Adjust values to show 12 as "full" and 0 as "empty"
        ''2011 05 05 2 bars appears at 11.75 (25%) and the minimum at 12.0 (100%)
        ''---------------------------------------------------------------------------------
        Dim intRoborealmBattery As Integer
        Dim strBattery As String
        Dim strRawBattery As String

        Try

            intRoborealmBattery = 0

            ' Scales the raw reading so that 127 maps to 12.5 V. A non-numeric reading gives Val 0,
            ' which is 0 V and shows 0%; an empty reading shows "   ??   ".
            strRawBattery = ftnGetVariableFromRR("battery")
            sngBotBatteryVoltage = CSng(Val(strRawBattery)) / 127 * 12.5
            ''Disp on Botcontrol screen
            intRoborealmBattery = Int(100.0 * (sngBotBatteryVoltage - 11.35) / 0.75)
            ' Clamping to 0..100 keeps voltages above 12.1 V or below 11.35 V inside the display
            ' range.
            If intRoborealmBattery > 100 Then intRoborealmBattery = 100
            If intRoborealmBattery < 0 Then intRoborealmBattery = 0
            ' Integer division rounds down to 20% steps, so 86 becomes 80. Only 0, 20, 40, 60, 80
            ' and 100 are shown, and 100 needs at least about 12.1 V (raw 123 or more).
            intRoborealmBattery = (intRoborealmBattery \ 20) * 20
            strStatusBotVoltage = "Bot: " & intRoborealmBattery.ToString & "%"
            If Trim(strRawBattery) = "" Then strStatusBotVoltage = "   ??   "

            ftnGetBattery = strStatusBotVoltage

            If ftnGetBattery = "   ??   " And boolBotConnected Then
                ''Speak if no data from either the MCU or the Roborealm script. 
                strBattery = "play phrase 'No power'"
                ftnRoboRealmCommand(strBattery)
            End If

            ' BatteryLifePercent is a fraction, so it is scaled by 100 and truncated by Int.
            sngLaptopBatteryPercent = ftnLaptopBatteryPercent()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetBattery " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
            ' Any failure returns "", so the battery status fields may keep their previous values.
            Return ""
        End Try
    End Function
    Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String
        ''---------------------------------------------------------------------------------
        ''Read the value return by Roborealm from the Atmega analog pin
        ''2011 02 18 NOT USED
        ''---------------------------------------------------------------------------------
        Try
            ' Analog reads always reply "".
            Return ""

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetAnalog " & ex.ToString) ''this would happen if the return value from Roborealm was empty and we cannot transform it to a number
        End Try
    End Function
    Private Function ftnGetDigital() As Byte
        Try
            Return "&Hff"
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetDigital " & ex.ToString)
        End Try
    End Function
    Private Function ftnSpeak(ByVal strCommand As String) As String
        ''---------------------------------------------------------------------------------
        ''Make Bot speak
        ''2008 11 24 New 
        '' Add ability to change what is spoken on the fly
        ''---------------------------------------------------------------------------------
        Dim strParsedText() As String

        Try
            '' Note: after the return statement, variables are not set!
            ftnSpeak = "OK"

            '=========================================================================================
            '' Split the command into words
            strParsedText = strCommand.Split(" ")

            ' A muted bot still replies "OK", so the sender cannot tell it stayed silent.
            If boolMute Then Return "OK"

            ' The whole command, including the "play" word, is passed to subSpeak.
            subSpeak(strCommand)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSpeak " & ex.ToString)
            Return ""
        End Try
    End Function
End Module
End Namespace
