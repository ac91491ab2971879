Option Explicit On
Imports System.Math
Imports System.Threading

Namespace TorreRio
Module modAPICommands
    Function ftnAPICommands(ByVal strAPIMessage As String, ByRef boolLoggedIn As Boolean) As String

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' This function recives commands from the API and
        '   executes them
        '
        ' Input:  strAPIMessage  command string
        ' Output: strAPIMessage  response string
        '
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        On Error Resume Next
        ' When called off the UI thread the whole body is skipped, so no command runs and the
        ' function returns Nothing; callers get a response only when it runs on the thread that
        ' owns frmTorreRioTop. With On Error Resume Next, a failing conversion such as CDbl on a
        ' non-numeric word skips only that statement and execution carries on.
        If frmTorreRioTop.InvokeRequired Then
            ' do nothing
        Else
            ' The login command is logged without its argument so that the password does not reach
            ' the debug log; every other command is logged in full.
            If boolDebugAPI_IF Then
                If Left(strAPIMessage, 5) = "login" Then
                    frmDebug.subWriteLogs(Color.Green, " \\\\\  API Received Command: login ****" & vbCrLf)
                Else
                    frmDebug.subWriteLogs(Color.Green, " \\\\\  API Received Command: " & strAPIMessage & vbCrLf)
                End If
            End If
            ' CType of vbCrLf to Char keeps only its first character, the carriage return, so this
            ' split cuts the message at the first CR. Element 0 is the single command line that is
            ' kept; anything after it is dropped.
            Dim strSplit() As String = strAPIMessage.Split(CType(vbCrLf, Char))
            strAPIMessage = strSplit(0)
            ' The status line shows the command as received, before the padding below is added.
            strStatusAPIMessage = "API: " & strAPIMessage
            ' Padding with eight "*" words means the argument indexes used below, up to
            ' strSplit(7), always exist. A missing argument therefore reads as "*", and Val("*")
            ' is 0, so numeric tests such as "> 0" reject it. For example, "set diameter" becomes
            ' "set diameter * * * * * * * *".
            strAPIMessage &= " * * * * * * * * "
            strSplit = strAPIMessage.Split(CType(vbCrLf, Char))
            ' Words are split on single spaces, so two spaces in a row produce an empty word that
            ' shifts the later arguments. A blank line splits to "" followed by the padding, which
            ' reaches the "" branch below.
            strSplit = strSplit(0).Split(CType(" ", Char))
            Dim intCount As Integer
            Dim tbpTempPose As typeBotPose
            Dim tmcTempDestination As typeMapCoordinate

            ' API_Timeout and login are checked before the logged-in test, so they work in any
            ' session state; every branch after the next one requires boolLoggedIn.
            If strSplit(0) = "API_Timeout" Then
                strAPIMessage = "API Timeout" & vbCrLf & "PLEASE LOGIN"

            ElseIf strSplit(0) = "login" Then
                ' Because boolLoggedIn is ByRef, the caller's session flag is set here. A login
                ' with no argument compares the padding "*" against the stored password.
                strAPIPasswordReceived = strSplit(1)
                If strAPIPasswordReceived = strApiPassword Then
                    strAPIMessage = "LOGIN ACCEPTED" & vbCrLf & "OK"
                    boolLoggedIn = True
                Else
                    strAPIMessage = "ERROR: INCORRECT PASSWORD"
                    boolLoggedIn = False
                End If

            ElseIf boolLoggedIn = False Then
                strAPIMessage = "PLEASE LOGIN"
                '''''''''''''''''''''''''''''''''''''''COMMANDS ACCEPTED WHEN LOGGED IN only 
            ElseIf strSplit(0) = "" Then
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "diameter" And Val(strSplit(2)) > 0 Then
                sngBotDiameter = CSng(Val(strSplit(2)))
                sngBotRadius = sngBotDiameter / 2
                frmTorreRioTop.subGuiUpdate()
                subConvertMapToArray()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "ltime" And Val(strSplit(2)) > 0 Then
                sngLocalizationTime = CSng(Val(strSplit(2)))
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "size" And Val(strSplit(2)) > 0 Then
                sngGridSize = CSng(Val(strSplit(2)))
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "units" And (strSplit(2) = "inch" Or strSplit(2) = "cm") Then
                strUnits = strSplit(2)
                subRecalculateVariables()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "offset" And Val(strSplit(2)) > 0 Then
                sngCameraOffset = CSng(Val(strSplit(2)))
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "simulated" And (strSplit(2) = "true" Or strSplit(2) = "false") Then
                ' CBool accepts the strings "true" and "false", which are the only values this
                ' branch lets through; the menu check mark and the flag are kept in step.
                frmTorreRioTop.mnuSimulatedMovement.Checked = CBool(strSplit(2))
                boolSimulatedMovement = CBool(strSplit(2))
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "velocity" Then
                sngBotLinearVelocity = CSng(Val(strSplit(2)))
                ftnSendCommand("set linear velocity " & sngBotLinearVelocity)
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "angular" And strSplit(2) = "velocity" Then
                sngBotAngularVelocity = CSng(Val(strSplit(3)))
                ftnSendCommand("set angular velocity " & sngBotAngularVelocity)
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "max" And Val(strSplit(2)) > 0 Then
                sngMaxTravel = CSng(Val(strSplit(2)))
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "pose" Then
                ' Each of the six pose fields may be "*" to keep its current value. Values are
                ' truncated by Int and stored as Short. For example, "set pose 120 45 * * 90" sets
                ' X=120, Y=45 and Orientation=90, and leaves both uncertainties unchanged.
                If strSplit(2) <> "*" AndAlso Val(CDbl(strSplit(2)) >= 0) Then tbpBotPose.Location.X = CShort(Int(Val(strSplit(2))))
                If strSplit(3) <> "*" AndAlso Val(CDbl(strSplit(3)) >= 0) Then tbpBotPose.Location.Y = CShort(Int(Val(strSplit(3))))
                If strSplit(4) <> "*" AndAlso Val(CDbl(strSplit(4)) >= 0) Then tbpBotPose.LocationUncertainty.X = CShort(Int(Val(strSplit(4))))
                If strSplit(5) <> "*" AndAlso Val(CDbl(strSplit(5)) >= 0) Then tbpBotPose.LocationUncertainty.Y = CShort(Int(Val(strSplit(5))))
                If strSplit(6) <> "*" AndAlso Val(CDbl(strSplit(6)) >= 0) Then tbpBotPose.Orientation = CShort(Int(Val(strSplit(6))))
                If strSplit(7) <> "*" AndAlso Val(CDbl(strSplit(7)) >= 0) Then tbpBotPose.OrientationUncertainty = CShort(Int(Val(strSplit(7))))
                frmTorreRioTop.subGuiUpdate()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "ranger" Then
                ' The ranger number must be between 1 and the top index of trfRangeFinders, and
                ' the orientation must not be negative; otherwise nothing changes, yet the reply
                ' is still OK.
                If Val(strSplit(2)) >= 1 And Val(strSplit(2)) <= UBound(trfRangeFinders) And Val(strSplit(3)) >= 0 Then
                    ' Enabling a ranger above the highest one so far raises that limit and also
                    ' the maximum of the ranger selector, so get rangers and the form both include
                    ' the new one.
                    If Val(strSplit(2)) > intHighestEnabledRangerNumber Then
                        intHighestEnabledRangerNumber = CShort(Val(strSplit(2)))
                        frmRangeFinder.updnFinderNumber.Maximum = intHighestEnabledRangerNumber
                    End If
                    trfRangeFinders(CInt(Val(strSplit(2)))).intOrientation = CShort(Val(strSplit(3)))
                    ' Ranges arrive in centimetres and are stored in map units through
                    ' ftnCmToMapUnits.
                    trfRangeFinders(CInt(Val(strSplit(2)))).sngRange = ftnCmToMapUnits(CSng(Val(strSplit(4))))
                    trfRangeFinders(CInt(Val(strSplit(2)))).boolEnable = True
                    ' When the max-range word is absent ("*") or negative, a default of 80 is
                    ' stored without unit conversion. For example, "set ranger 2 45 100" gives
                    ' ranger 2 orientation 45, range ftnCmToMapUnits(100) and max range 80.
                    If strSplit(5) <> "*" AndAlso Val(strSplit(5)) >= 0 Then
                        trfRangeFinders(CInt(Val(strSplit(2)))).sngMaxRange = ftnCmToMapUnits(CSng(Val(strSplit(5))))
                    Else
                        trfRangeFinders(CInt(Val(strSplit(2)))).sngMaxRange = 80
                    End If
                    boolRangersAreEnabled = True
                End If
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "orientation" And Val(strSplit(2)) >= 0 And Val(strSplit(3)) >= 0 Then
                ' The orientation is passed through ftnConvertTo360 before use; the uncertainty is
                ' truncated to a whole number.
                intApiOrientation = ftnConvertTo360(CShort(Val(strSplit(2))))
                intApiUncertainty = CShort(Int(Val(strSplit(3))))
                ' In SLAM mode the reported orientation is applied without condition and the bot
                ' is redrawn. The status line is skipped while the bot moves or while the user is
                ' editing the orientation control.
                If boolSlam = True Then
                    tbpBotPose.Orientation = intApiOrientation
                    tbpBotPose.OrientationUncertainty = intApiUncertainty
                    If boolBotIsMoving = False And frmTorreRioTop.updnOrientation.Focused = False Then frmTorreRioTop.subUpdateStatusLine()
                    subDrawBot(tbpBotPose)
                End If
                ' Outside SLAM, a reading is taken only when the bot is not driving to a
                ' destination and is either not docking, already docked or paused. It must also be
                ' at least as certain as the current orientation: with a current uncertainty of
                ' 10, a reading with 8 is accepted and one with 12 is ignored.
                If boolDrivingToDestination = False Then
                    If boolDock = False Or boolDocked = True Or boolPause = True Then
                        If intApiUncertainty <= tbpBotPose.OrientationUncertainty Then
                            tbpBotPose.OrientationUncertainty = intApiUncertainty
                            tbpBotPose.Orientation = intApiOrientation
                            If boolBotIsMoving = False And frmTorreRioTop.updnOrientation.Focused = False Then frmTorreRioTop.subUpdateStatusLine()
                        End If
                    End If
                End If
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "bearing" And Val(strSplit(2)) >= 0 And Val(strSplit(3)) >= 0 Then
                ' A bearing is converted to orientation as 90 minus the bearing. Bearing 0 gives
                ' 90 and bearing 90 gives 0; bearing 180 gives -90 before ftnConvertTo360 is
                ' applied.
                intApiOrientation = ftnConvertTo360(90 - CShort(Val(strSplit(2))))
                intApiUncertainty = CShort(Int(Val(strSplit(3))))
                If boolSlam = True Then
                    tbpBotPose.Orientation = intApiOrientation
                    ' Unlike set orientation, SLAM mode here keeps the smaller of the new and
                    ' current uncertainty rather than replacing it.
                    tbpBotPose.OrientationUncertainty = Min(intApiUncertainty, tbpBotPose.OrientationUncertainty)
                    If boolBotIsMoving = False Then frmTorreRioTop.subUpdateStatusLine()
                    subDrawBot(tbpBotPose)
                End If
                If boolDrivingToDestination = False Then
                    If boolDock = False Or boolDocked = True Or boolPause = True Then
                        If intApiUncertainty <= tbpBotPose.OrientationUncertainty Then
                            tbpBotPose.OrientationUncertainty = intApiUncertainty
                            tbpBotPose.Orientation = intApiOrientation
                        End If
                    End If
                End If
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "laptop_battery" Then
                If strSplit(2) <> "*" AndAlso Val(CDbl(strSplit(2)) >= 0) Then
                    ' The value is read as a fraction and stored as a whole percent, so 0.876
                    ' becomes 87.
                    sngLaptopBatteryPercent = CSng(Int(Val(strSplit(2)) * 100))
                    frmTorreRioTop.subUpdateStatusLine()
                End If
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "set" And strSplit(1) = "destination" Then
                ' X and Y may each be "*" to keep the current destination coordinate. The result
                ' is then passed through ftnCheckMapArrayLimits before use.
                If strSplit(2) <> "*" AndAlso Val(CDbl(strSplit(2)) >= 0) Then tmcDestination.X = CShort(Int(Val(strSplit(2))))
                If strSplit(3) <> "*" AndAlso Val(CDbl(strSplit(3)) >= 0) Then tmcDestination.Y = CShort(Int(Val(strSplit(3))))
                tmcDestination = ftnCheckMapArrayLimits(tmcDestination)
                ' Stop and dock flags are cleared before driving starts, because a leftover stop
                ' or dock request would otherwise affect the new trip.
                boolStop = False
                boolDock = False
                subDrawDestination(tmcDestination)
                If boolVerboseLogFile Then
                    frmDebug.subWriteLogs(Color.Black, "  ")
                    frmDebug.subWriteLogs(Color.Black, "/////////////////////////////////////////////////////////////////////////////////  ")
                    frmDebug.subWriteLogs(Color.Black, "  ")
                    frmDebug.subWriteLogs(Color.Black, " DESTINATION = " & CShort(tmcDestination.X) & ", " & CShort(tmcDestination.Y))
                    frmDebug.subWriteLogs(Color.Black, "  ")
                    frmDebug.subWriteLogs(Color.Black, "  ")
                End If
                ' The GUI is refreshed before subDriveToDestination_Top is called, so the new
                ' destination is shown first; the OK reply is built only after that call returns.
                frmTorreRioTop.subGuiUpdate()
                subDriveToDestination_Top(tmcDestination)
                strAPIMessage = "OK"

            ElseIf strSplit(0) = "dock" Then
                ' The Dock menu item is checked before docking begins, so the menu reflects the
                ' docking request.
                frmTorreRioTop.mnuDock.Checked = True
                frmDock.subDock()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "localize" Then
                ' The robot is sent "events" first, and localization then replaces tbpBotPose. The
                ' reply is the new pose in the same field order as set pose.
                ftnSendCommand("events")
                tbpBotPose = ftnLocalize_Top(tbpBotPose)
                strAPIMessage = "Pose = " & CShort(tbpBotPose.Location.X) & " " & CShort(tbpBotPose.Location.Y) & " " & CShort(tbpBotPose.LocationUncertainty.X) & " " & CShort(tbpBotPose.LocationUncertainty.Y) & " " & CShort(tbpBotPose.Orientation) & " " & CShort(tbpBotPose.OrientationUncertainty) & vbCrLf
                strAPIMessage &= "OK"
            ElseIf strSplit(0) = "stop" Then
                frmDebug.subWriteLogs(Color.Navy, "API Command Received: stop")
                ' Stopping also clears boolPoseConfirmedAfterCollision and the dock request.
                tbpBotPose = ftnBotStop(tbpBotPose)
                boolPoseConfirmedAfterCollision = False
                boolDock = False
                frmTorreRioTop.subGuiUpdate()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "bumper" Then
                ' Each bumper side maps to a collision code. An unknown side leaves
                ' byteCollisionCode_API unchanged, yet the reply is still OK.
                Select Case strSplit(1)
                    Case "left" : byteCollisionCode_API = 5
                    Case "right" : byteCollisionCode_API = 6
                    Case "front" : byteCollisionCode_API = 4
                    Case "rear" : byteCollisionCode_API = 3
                End Select
                strAPIMessage = "OK"
            ' A missing file name is the padding "*", which Dir would take as a pattern and match.
            ElseIf strSplit(0) = "load" And strSplit(1) = "settings" And IO.File.Exists(strSplit(2)) Then
                LoadSettings(strSplit(2))
                frmTorreRioTop.subGuiUpdate()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "load" And strSplit(1) = "map" And IO.File.Exists(strSplit(2)) Then
                frmTorreRioTop.subOpenMap(strSplit(2))
                frmTorreRioTop.subGuiUpdate()
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "save" And strSplit(1) = "settings" Then
                ' The save-settings menu handler is called directly, with tlmLandMarkArray passed
                ' as its sender and no event arguments.
                frmTorreRioTop.mnuSaveSettings_Click(tlmLandMarkArray, Nothing)
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "get" And strSplit(1) = "pose" Then
                strAPIMessage = "POSE = " & CShort(tbpBotPose.Location.X) & " " & CShort(tbpBotPose.Location.Y) & " " & CShort(tbpBotPose.LocationUncertainty.X) & " " & CShort(tbpBotPose.LocationUncertainty.Y) & " " & CShort(tbpBotPose.Orientation) & " " & CShort(tbpBotPose.OrientationUncertainty) & vbCrLf
                strAPIMessage &= "OK"
            ElseIf strSplit(0) = "get" And strSplit(1) = "rangers" Then
                strAPIMessage = ""
                ' Only enabled rangers up to the highest number are listed. Each one is re-read
                ' from frmRangeFinder first, then written as "number range orientation offsetX
                ' offsetY".
                For intCount = 1 To intHighestEnabledRangerNumber
                    If trfRangeFinders(intCount).boolEnable Then
                        trfRangeFinders(intCount).sngRange = frmRangeFinder.ftnRangeFinderRange(CShort(intCount))
                        strAPIMessage &= intCount & " " & trfRangeFinders(intCount).sngRange & " " & trfRangeFinders(intCount).intOrientation & " " & trfRangeFinders(intCount).intOffset.X & " " & trfRangeFinders(intCount).intOffset.Y & vbCrLf
                    End If
                Next
                strAPIMessage &= "OK"
            ElseIf strSplit(0) = "get" And strSplit(1) = "status" Then
                ' Docked takes precedence over moving, so a docked bot always reports docked.
                If boolDocked Then
                    strAPIMessage = "docked" & vbCrLf & "OK"
                ElseIf boolBotIsMoving = False Then
                    strAPIMessage = "stopped" & vbCrLf & "OK"
                Else
                    strAPIMessage = "moving" & vbCrLf & "OK"
                End If
            ElseIf strSplit(0) = "get" And strSplit(1) = "path" Then
                strAPIMessage = "PATH = " & vbCrLf
                ' The pose and destination are saved so the path can be walked on the real
                ' variables and then put back. Missing coordinates read as 0 and are then limited
                ' to the map by ftnCheckMapArrayLimits.
                tbpTempPose = tbpBotPose
                tmcTempDestination = tmcDestination
                tmcDestination.X = Convert.ToSingle(Val(strSplit(2)))
                tmcDestination.Y = Convert.ToSingle(Val(strSplit(3)))
                tmcDestination = ftnCheckMapArrayLimits(tmcDestination)
                ' Path matrix and costs are built toward the requested point from the current
                ' location; ftnFindTargetPose then steps along them.
                subGeneratePathMatrix()
                ftnGeneratePathCosts(tmcDestination, tbpBotPose.Location)
                ' Each step's location is added to the reply until the destination is reached or a
                ' stop or shutdown flag is set.
                Do While ftnMapLocationsEqual(tmcDestination, tbpBotPose.Location) = False And boolStop = False And boolShutDown = False
                    tbpBotPose = ftnFindTargetPose(tbpBotPose)
                    strAPIMessage &= " " & tbpBotPose.Location.X & "  " & tbpBotPose.Location.Y & vbCrLf
                Loop
                ' Only the pose and destination are restored; the path matrix and costs built
                ' above stay as generated.
                tbpBotPose = tbpTempPose
                tmcDestination = tmcTempDestination
                strAPIMessage &= "OK"
            ElseIf strSplit(0) = "transmit" Then
                ' The command word and every "*" are removed, including the padding and any
                ' asterisk in the payload. The spaces from the padding remain: "transmit play" is
                ' sent as "play" followed by nine spaces and a CRLF.
                If InStr(strAPIMessage, "transmit") Then strAPIMessage = strAPIMessage.Replace("transmit ", "")
                If InStr(strAPIMessage, "*") Then strAPIMessage = strAPIMessage.Replace("*", "")
                ftnSendCommand(strAPIMessage & vbCrLf)
                strAPIMessage = "OK"
            ElseIf strSplit(0) = "subReceive" Then
                ' Whatever ftnGetER1Response returns is passed back with OK appended directly
                ' after it.
                strAPIMessage = ftnGetER1Response(1000)
                strAPIMessage &= "OK"
            ElseIf strSplit(0) = "help" Or strSplit(0) = "?" Then
                strAPIMessage = "VALID COMMANDS :" & vbCrLf
                strAPIMessage &= "  " & vbCrLf
                strAPIMessage &= "    set diameter xxx" & vbCrLf
                strAPIMessage &= "    set ltime xxx" & vbCrLf
                strAPIMessage &= "    set size xxx" & vbCrLf
                strAPIMessage &= "    set units xxx" & vbCrLf
                strAPIMessage &= "    set velocity xxx" & vbCrLf
                strAPIMessage &= "    set angular velocity xxx" & vbCrLf
                strAPIMessage &= "    set pose xxx xxx xx xx xxx xx" & vbCrLf
                strAPIMessage &= "    set ranger x xxx xx " & vbCrLf
                strAPIMessage &= "    set orientation xx xx" & vbCrLf
                strAPIMessage &= "    set bearing xx xx" & vbCrLf
                strAPIMessage &= "    set laptop_battery xx" & vbCrLf
                strAPIMessage &= "    set destination xxxx xxx" & vbCrLf
                strAPIMessage &= "    set simulated xx " & vbCrLf
                strAPIMessage &= "    set max xx" & vbCrLf
                strAPIMessage &= "    set offset xx" & vbCrLf
                strAPIMessage &= "    localize" & vbCrLf
                strAPIMessage &= "    stop" & vbCrLf
                strAPIMessage &= "    dock" & vbCrLf
                strAPIMessage &= "    bumper xxxx" & vbCrLf
                strAPIMessage &= "    get pose" & vbCrLf
                strAPIMessage &= "    get rangers" & vbCrLf
                strAPIMessage &= "    get path xxx xxx" & vbCrLf
                strAPIMessage &= "    get status" & vbCrLf
                strAPIMessage &= "    login xxx" & vbCrLf
                strAPIMessage &= "    load settings xxx" & vbCrLf
                strAPIMessage &= "    save settings " & vbCrLf
                strAPIMessage &= "    load map xxx" & vbCrLf
                strAPIMessage &= "    transmit xxxxxxx" & vbCrLf
                strAPIMessage &= "    subReceive" & vbCrLf
                strAPIMessage &= "OK"
            Else
                strAPIMessage = "ERROR  UNRECOGNIZED COMMAND"
            End If
            ' Every reply, including errors and the login prompt, ends with " >" so the client can
            ' tell where a response ends.
            strAPIMessage &= " >"
            ftnAPICommands = strAPIMessage
            If boolDebugAPI_IF Then frmDebug.subWriteLogs(Color.Green, " \\\\\  API Response: " & strAPIMessage)
        End If
    End Function

End Module
End Namespace
