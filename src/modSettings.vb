Imports System.IO
Imports System.Xml.Serialization
Imports System.Net

Namespace TorreRio
''' <summary>
''' Keeps the program's settings in module-wide globals and moves them to and from an XML file
''' through BotSettings. SaveSettings fills a fresh BotSettings from the globals and asks it to
''' write itself. LoadSettings asks BotSettings for a deserialized instance and copies its values
''' back into the globals and into some controls on frmDock and frmTorreRioTop. Both routines catch
''' every exception and pass a fixed message to frmDebug.subWriteLogs instead of rethrowing.
''' </summary>
Public Module modSettings
    ''' <summary>
    ''' Builds the snapshot with the parameterless constructor, so none of the global assignments
    ''' made by the long BotSettings constructor happen here. The result becomes True once
    ''' SaveSettingsXml returns without an exception. Any exception before that point leaves the
    ''' unassigned function result at its Boolean default, False.
    ''' </summary>
    Public Function SaveSettings(ByVal strFileName As String) As Boolean
        Try
            'save all of the settings values...
            Dim selectSettings As New BotSettings

            ' Every assignment goes through a property setter. Most setters store the value as
            ' given, but the array properties copy element by element into arrays the object
            ' already owns. Their loop bounds therefore depend on the current sizes of the
            ' globals; see the setters of xml_trfRangeFinders, xml_intRangeCorrectionFactor,
            ' xml_LandMark and xml_RangeLandMark.
            With selectSettings
                ' These five dock values are the ones LoadSettings later pushes back into frmDock
                ' controls, so adding a dock setting means touching both routines and the dock
                ' form.
                .xml_tmcDock = tmcDock
                .xml_boolDockBackIn = boolDockBackIn
                .xml_intDockOrientation = intDockOrientation
                .xml_intDockTriggerPC = intDockTriggerPC
                .xml_sngDockTriggerBot = sngDockTriggerBot
                .xml_boolRemoteKinect = boolRemoteKinect
                .xml_sngKinectCalibrate = sngKinectCalibrate
                .xml_sngKinectCurveAdjust = sngKinectCurveAdjust
                ' Convert.ToString returns "" for Nothing. An unset address is therefore saved as
                ' an empty string, and LoadSettings then keeps the current address.
                .xml_ipKinectAddress = Convert.ToString(ipKinectAddress)
                .xml_tmcScanVectorOffset = tmcScanVectorOffset
                .xml_intNumberOfBeams = intNumberOfBeams
                .xml_intDefaultElevation = intDefaultElevation
                ' Stored as its text form, which IPAddress.Parse in LoadSettings turns back into
                ' an address. Nothing is written as an empty string and is skipped on load.
                .xml_Robot_IPAddress = Convert.ToString(ipRobot_IPAddress)
                ' The port is written as a plain integer. On load there is no range check or
                ' fallback, so a file without this element sets intRobot_Port to 0.
                .xml_Robot_Port = intRobot_Port
                .xml_sngLocalizationTime = sngLocalizationTime
                .xml_intCompassOrientationOffset = intCompassOrientationOffset
                .xml_sngAngularVelocityCorrectionFactor = sngAngularVelocityCorrectionFactor
                .xml_sngBotLinearAcceleration = sngBotLinearAcceleration
                .xml_sngBotLinearVelocity = sngBotLinearVelocity
                .xml_sngBotAngularVelocity = sngBotAngularVelocity
                .xml_sngBotAngularAcceleration = sngBotAngularAcceleration
                ' Saved as is, even when 0. The substitution of 64 for 0 happens only on load.
                .xml_intNumberOfBeamsDefault = intNumberOfBeamsDefault
                .xml_strNewsURL = strNewsURL
                .xml_strWeatherURL = strWeatherURL
                ' LoadSettings copies this back without the empty check used for the URLs, so an
                ' empty or missing element replaces the current value.
                .xml_strPassword = strPassword
                .xml_sngBotDiameter = sngBotDiameter
                .xml_sngCameraOffset = sngCameraOffset
                .xml_sngCameraFOV = sngCameraFOV
                .xml_ticCameraResolution = ticCameraResolution
                .xml_sngBotMovementAccuracy = sngBotMovementAccuracy
                .xml_sngMaxTravel = sngMaxTravel
                .xml_sngZoom = sngZoom
                ' The element is named xml_sngVideoDelay but carries sngStartOfMoveDelay. Keep
                ' both sides mapped the same way, or saved files will load into the wrong setting.
                .xml_sngVideoDelay = sngStartOfMoveDelay
                .xml_sngGridSize = sngGridSize
                .xml_strUnits = strUnits
                ' XmlSerializer writes only the public fields and read/write properties of
                ' typeBotPose, so any member it cannot see is not carried between save and load.
                .xml_tbpBotPose = tbpBotPose
                ' The setter copies indices 1 to 14 of the global into the object's 15-slot array,
                ' so trfRangeFinders must have an upper bound of at least 14. Index 0 of the
                ' global is never copied, and slot 0 here keeps its default.
                .xml_trfRangeFinders = trfRangeFinders
                ' intRangeCorrectionFactor decides both the array size chosen when selectSettings
                ' was created and the loop bound of the setter, so the two match here as long as
                ' the global is not resized between those steps.
                .xml_intRangeCorrectionFactor = intRangeCorrectionFactor
                ' The setter copies 0 to UBound(tlmLandMarkArray) into a fixed 129-element array.
                ' The global must therefore have no more than 129 elements.
                .xml_LandMark = tlmLandMarkArray
                ' Copies the global's elements up to UBound(tlm2DScanLandMarkArray) into a fixed
                ' 129-slot array, so the same 129-element limit as for the landmark array above
                ' applies to this global.
                .xml_RangeLandMark = tlm2DScanLandMarkArray
                .xml_boolShowMore = boolShowMore
                .xml_boolPCVoice = boolPCVoice
                .xml_boolVoiceCommandEnable = boolVoiceCommandEnable
                .xml_boolVerboseLogFile = boolVerboseLogFile
                .xml_boolEnableYRotation = boolEnableYRotation
                .xml_boolSimulatedMovement = boolSimulatedMovement
                ' These five keep the xml_mnu element names of the older window's menu items.
                .xml_mnuEnableLocalRCC = boolEnableLocalRCC
                .xml_mnuEnableGotAGlyph = boolEnableGotAGlyph
                .xml_mnuEnableAVM = boolEnableAVM
                .xml_mnuEnableLocalRR = boolEnableLocalRR
                .xml_mnuEnableBotRCC = boolEnableBotRCC
                ' These view and motion flags are restored into globals only. LoadSettings updates
                ' no control for them.
                .xml_boolViewLM = boolViewLM
                .xml_boolViewDebug = boolViewDebug
                .xml_boolEnableLocalizationWhileMoving = boolEnableLocalizationWhileMoving
                .xml_boolEnableMidCourseCorrection = boolEnableMidCourseCorrection
                .xml_boolEnableXY_Motion = boolEnableXY_Motion
                ' Mute, log file, simulated movement and bumper switches are the flags whose menu
                ' check marks LoadSettings sets again after reading.
                .xml_boolMute = boolMute
                .xml_boolLogFileEnable = boolLogFileEnable
                .xml_boolER1Selected = boolER1Selected
                .xml_boolEnableBumperSwitches_ER1 = boolEnableBumperSwitches_ER1
                .xml_boolEnableEvolutionIR_ER1 = boolEnableEvolutionIR_ER1
                ' Saved next to the IR enable flag as a plain integer, with no range check in
                ' either direction.
                .xml_intEvolution_IR_Threshold = intEvolution_IR_Threshold
                .xml_boolEnableRangerAveraging = boolEnableRangerAveraging
                .xml_boolRoboRealmBotSelected = boolRoboRealmBotSelected
                .xml_boolAllowRoboRealmToControlBot = boolAllowRoboRealmToControlBot
                ' Set by the menus of frmTorreRioTop and the camera and landmark setup forms.
                .xml_boolHeroSelected = boolHeroSelected
                .xml_boolGBotSelected = boolGBotSelected
                ' LoadSettings copies the com name back even when it is empty. strRccProgram, by
                ' contrast, is only replaced there when the file holds a non-empty value.
                .xml_strBotComName = strBotComName
                .xml_strRccProgram = strRccProgram
                ' The two power levels and the wheel separation pass through unchanged in both
                ' directions, and no default is applied for zero.
                .xml_intPowerMoving = intPowerMoving
                .xml_intPowerStopped = intPowerStopped
                .xml_sngBotWheelSeparation = sngBotWheelSeparation
                ' Only the maximum linear velocity is stored. LoadSettings recreates the planned
                ' velocity from it.
                .xml_sngBotLinearVelocityMax = sngBotLinearVelocityMax
                .xml_sngSteeringBiasOffsetCorrection = sngSteeringBiasOffsetCorrection
                .xml_strApiPassword = strApiPassword
                .xml_boolEnableVideo = boolEnableVideo
                .xml_boolEnableFaceRecognition = boolEnableFaceRecognition
                ' Saved and restored as a plain integer with no range check.
                .xml_intVideoSource = intVideoSource
                .xml_sngCameraOffsetDegrees = sngCameraOffsetDegrees
                .xml_boolEnableRcc = boolEnableRcc
                ' Read from the arm form's field rather than from a module global. LoadSettings
                ' and the long constructor write the loaded value back to the same field, so both
                ' directions depend on frmArm being reachable.
                .xml_boolEnableArm = frmArm.boolEnableArm
            End With
            ' A failed write in SaveSettingsXml raises an exception that reaches the Catch below,
            ' and the redraw is skipped and False returned.
            selectSettings.SaveSettingsXml(strFileName)
            ' The result is set before the GUI refresh. If subGuiUpdate throws, the exception is
            ' still caught and logged, but the function returns True because the file has already
            ' been written.
            SaveSettings = True

            ' Runs only after the file has been written without error.
            frmTorreRioTop.subGuiUpdate()
        Catch ex As Exception
            ' The handler ignores ex and logs a fixed message. The function result stays at
            ' whatever value was assigned before the exception.
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in SaveSettings")
        End Try
    End Function

    ''' <summary>
    ''' Reads the file into a BotSettings and copies its values into the globals in a fixed order,
    ''' updating frmDock and some menu check marks as it goes. Deserialization builds the object
    ''' through the parameterless constructor and property setters, so the array setters use the
    ''' current global sizes while the file is read. There is no return value. The only sign of
    ''' failure is the debug log line from the Catch, and values assigned before a failure stay
    ''' applied.
    ''' </summary>
    Public Sub LoadSettings(ByVal strFileName As String)
        Try
            'load all settings values to settings form...
            Dim selectSettings As BotSettings
            ' A Nothing result from a missing or unreadable file fails on the first member access
            ' below, before any global is assigned. The Catch then logs it, and every setting
            ' keeps its previous value.
            selectSettings = BotSettings.LoadSettingsXml(strFileName)

            ' tmcDock is assigned before the controls, so the X and Y shown on frmDock come from
            ' the loaded coordinate.
            tmcDock = selectSettings.xml_tmcDock
            ' NumericUpDown.Value throws when given a value outside the control's Minimum and
            ' Maximum, and that aborts the rest of the load. CInt rounds half to even, so 2.5
            ' becomes 2 and 3.5 becomes 4.
            frmDock.UpDnLocX.Value = CInt(tmcDock.X)
            frmDock.UpDnLocY.Value = CInt(tmcDock.Y)
            intDockOrientation = selectSettings.xml_intDockOrientation
            ' The Integer is widened to Decimal for NumericUpDown.Value, and the same Minimum and
            ' Maximum rule as for the dock location applies. The PC trigger control below follows
            ' the same rule.
            frmDock.updnOrientation.Value = intDockOrientation
            intDockTriggerPC = selectSettings.xml_intDockTriggerPC
            frmDock.UpDownPCTrigger.Value = intDockTriggerPC
            sngDockTriggerBot = selectSettings.xml_sngDockTriggerBot
            ' ToString uses the current culture, so 12.5 shows as "12.5" or "12,5" depending on
            ' the machine's decimal separator.
            frmDock.txtBotBatteryTrigger.Text = sngDockTriggerBot.ToString
            boolDockBackIn = selectSettings.xml_boolDockBackIn
            frmDock.chkBackIn.Checked = boolDockBackIn

            ' These three values are restored into globals only. No control is updated for them
            ' here.
            boolRemoteKinect = selectSettings.xml_boolRemoteKinect
            sngKinectCalibrate = selectSettings.xml_sngKinectCalibrate
            sngKinectCurveAdjust = selectSettings.xml_sngKinectCurveAdjust
            ' Loading stops at the first statement that throws, and the rest of the block is
            ' skipped. An empty address, as saved when the address was Nothing, keeps the current
            ' one. A malformed address here leaves the docking values above applied and everything
            ' below unchanged.
            If Trim(selectSettings.xml_ipKinectAddress) <> "" Then ipKinectAddress = IPAddress.Parse(selectSettings.xml_ipKinectAddress.Trim)
            ' No fallback is applied to the beam count, unlike intNumberOfBeamsDefault below, so a
            ' missing element sets it to 0.
            intNumberOfBeams = selectSettings.xml_intNumberOfBeams
            intDefaultElevation = selectSettings.xml_intDefaultElevation
            tmcScanVectorOffset = selectSettings.xml_tmcScanVectorOffset

            ' Trim drops surrounding whitespace before parsing. A missing or empty element keeps
            ' the current address.
            If Trim(selectSettings.xml_Robot_IPAddress) <> "" Then ipRobot_IPAddress = IPAddress.Parse(selectSettings.xml_Robot_IPAddress.Trim)
            ' A missing element sets the port to 0, and no range check is made.
            intRobot_Port = selectSettings.xml_Robot_Port

            ' Restored without checks, so a missing element yields 0 for each of these.
            sngLocalizationTime = selectSettings.xml_sngLocalizationTime
            intCompassOrientationOffset = selectSettings.xml_intCompassOrientationOffset

            sngAngularVelocityCorrectionFactor = selectSettings.xml_sngAngularVelocityCorrectionFactor
            sngBotLinearAcceleration = selectSettings.xml_sngBotLinearAcceleration
            ' A missing element deserializes as 0, so a non-positive acceleration falls back to 1.
            ' Velocities get no such floor.
            If sngBotLinearAcceleration <= 0 Then
                ' For example, a file holding 0 or -2 for the linear acceleration leaves
                ' sngBotLinearAcceleration at 1, while 0.4 is kept as 0.4.
                sngBotLinearAcceleration = 1
            End If

            sngBotLinearVelocity = selectSettings.xml_sngBotLinearVelocity
            sngBotAngularVelocity = selectSettings.xml_sngBotAngularVelocity
            sngBotAngularAcceleration = selectSettings.xml_sngBotAngularAcceleration
            If sngBotAngularAcceleration <= 0 Then
                ' Same rule as the linear acceleration: a zero, negative or missing value becomes
                ' 1.
                sngBotAngularAcceleration = 1
            End If

            ' Only the two velocities are pushed to a connected robot. The accelerations are
            ' stored locally and not sent. Int rounds toward negative infinity, so 12.7 is sent as
            ' 12 and -0.5 as -1.
            If boolBotConnected = True Then
                ' The commands are sent only when boolBotConnected is True at the moment of
                ' loading. A robot that connects later does not get these values from this
                ' routine.
                ftnSendCommand("set linear velocity " & Int(sngBotLinearVelocity).ToString)
                ftnSendCommand("set angular velocity  " & Int(sngBotAngularVelocity).ToString)
            End If

            intNumberOfBeamsDefault = selectSettings.xml_intNumberOfBeamsDefault
            ' Zero, including a missing element, means no saved default, so 64 beams is used
            ' instead.
            If intNumberOfBeamsDefault = 0 Then
                ' A file without this element deserializes it as 0, so the result ends at 64. A
                ' saved 32 stays 32.
                intNumberOfBeamsDefault = 64
            End If

            ' VB string comparison treats Nothing as equal to "". A missing or empty URL therefore
            ' keeps the current value instead of blanking it.
            If selectSettings.xml_strNewsURL <> "" Then
                strNewsURL = selectSettings.xml_strNewsURL
            End If

            If selectSettings.xml_strWeatherURL <> "" Then
                strWeatherURL = selectSettings.xml_strWeatherURL
            End If

            ' The password is copied without an empty check, unlike the URLs, so an empty or
            ' missing element replaces the current value with "" or Nothing.
            strPassword = selectSettings.xml_strPassword
            sngBotDiameter = selectSettings.xml_sngBotDiameter
            ' The radius is derived rather than stored. A diameter of 18 gives a radius of 9 in
            ' the same map units.
            sngBotRadius = sngBotDiameter / 2

            ' These camera and movement values have no fallbacks, so a missing element sets each
            ' of them to 0.
            sngCameraFOV = selectSettings.xml_sngCameraFOV
            ticCameraResolution = selectSettings.xml_ticCameraResolution
            sngBotMovementAccuracy = selectSettings.xml_sngBotMovementAccuracy
            sngCameraOffset = selectSettings.xml_sngCameraOffset
            sngMaxTravel = selectSettings.xml_sngMaxTravel
            sngZoom = selectSettings.xml_sngZoom
            ' Reads the element named for the video delay into sngStartOfMoveDelay, matching the
            ' mapping SaveSettings uses.
            sngStartOfMoveDelay = selectSettings.xml_sngVideoDelay
            sngGridSize = selectSettings.xml_sngGridSize
            ' Non-positive grid sizes fall back to 1, so a missing element never yields a zero
            ' grid.
            If sngGridSize <= 0 Then
                ' For example, 0.5 stays 0.5, while 0, -3 or a missing element becomes 1.
                sngGridSize = 1
            End If

            ' Copied even when the element is missing, in which case strUnits becomes Nothing.
            strUnits = selectSettings.xml_strUnits
            ' This depends on sngBotRadius, so it must run after the radius is derived above. If
            ' the radius converts to 9 inches, the result is 32 - 9 - 0.5 = 22.5 before it is
            ' assigned.
            byteNoGoNearWallSpaceThreshold = 32 - ftnMapUnitsToInches(sngBotRadius) - 0.5
            ' The whole pose is replaced. The long constructor copies only Location,
            ' LocationUncertainty, Orientation and OrientationUncertainty.
            tbpBotPose = selectSettings.xml_tbpBotPose

            ' Only indices 1 to 14 are copied. Index 0 is saved in the file but never restored.
            For i As Integer = 1 To 14 Step 1
                ' The source array has 15 slots, and the global must also have an upper bound of
                ' at least 14.
                trfRangeFinders(i) = selectSettings.xml_trfRangeFinders(i)
            Next
            ' The loop bound comes from the current global array, so the file must hold at least
            ' that many entries.
            For i As Integer = 0 To UBound(intRangeCorrectionFactor) Step 1
                ' Each element is copied, so the global keeps its own array and size.
                intRangeCorrectionFactor(i) = selectSettings.xml_intRangeCorrectionFactor(i)
            Next
            ' The property getter returns the settings object's own backing array. After this
            ' assignment the global shares that 129-element array, whatever size it had before.
            tlmLandMarkArray = selectSettings.xml_LandMark
            ' The same sharing applies here: tlm2DScanLandMarkArray now refers to the settings
            ' object's 129-slot array.
            tlm2DScanLandMarkArray = selectSettings.xml_RangeLandMark

            ' Restored into globals only, with no control updated.
            boolPCVoice = selectSettings.xml_boolPCVoice
            boolVoiceCommandEnable = selectSettings.xml_boolVoiceCommandEnable
            boolShowMore = selectSettings.xml_boolShowMore
            ' The flag itself is always stored. Only the debug flags below depend on it being
            ' True.
            boolVerboseLogFile = selectSettings.xml_boolVerboseLogFile
            ' This only switches the debug flags on. A False value leaves each flag as it was, it
            ' does not clear it.
            If boolVerboseLogFile = True Then
                boolDebugDrive = boolVerboseLogFile
                boolDebugLWM = boolVerboseLogFile
                boolDebugObstacle = boolVerboseLogFile
                boolDebugER1IF = boolVerboseLogFile
                boolDebugAPI_IF = boolVerboseLogFile
                boolDebugOdometry = boolVerboseLogFile
                boolDebugLocalize2D = boolVerboseLogFile
                boolDebugKinect = boolVerboseLogFile
                boolDebugDock = boolVerboseLogFile
                boolDebugCompass = boolVerboseLogFile
                boolDebugPath = boolVerboseLogFile
            End If

            boolEnableYRotation = selectSettings.xml_boolEnableYRotation
            boolSimulatedMovement = selectSettings.xml_boolSimulatedMovement
            ' The menu check mark is set from the loaded flag so that the menu and the global
            ' agree. The mute, log file and bumper switch menus below follow the same pattern.
            frmTorreRioTop.mnuSimulatedMovement.Checked = boolSimulatedMovement

            ' The five enable flags are read from the xml_mnu elements, and no menu item is set
            ' here for them.
            boolEnableLocalRCC = selectSettings.xml_mnuEnableLocalRCC
            boolEnableGotAGlyph = selectSettings.xml_mnuEnableGotAGlyph
            boolEnableAVM = selectSettings.xml_mnuEnableAVM
            boolEnableLocalRR = selectSettings.xml_mnuEnableLocalRR
            boolEnableBotRCC = selectSettings.xml_mnuEnableBotRCC

            boolViewLM = selectSettings.xml_boolViewLM
            boolViewDebug = selectSettings.xml_boolViewDebug

            boolEnableLocalizationWhileMoving = selectSettings.xml_boolEnableLocalizationWhileMoving
            boolEnableMidCourseCorrection = selectSettings.xml_boolEnableMidCourseCorrection
            boolEnableXY_Motion = selectSettings.xml_boolEnableXY_Motion

            boolMute = selectSettings.xml_boolMute
            frmTorreRioTop.mnuMute.Checked = boolMute

            boolLogFileEnable = selectSettings.xml_boolLogFileEnable
            frmTorreRioTop.mnuLogFileEnable.Checked = boolLogFileEnable

            ' The three robot-type flags are loaded independently, and nothing here forces only
            ' one of them to be True.
            boolER1Selected = selectSettings.xml_boolER1Selected
            boolHeroSelected = selectSettings.xml_boolHeroSelected
            boolGBotSelected = selectSettings.xml_boolGBotSelected
            strBotComName = selectSettings.xml_strBotComName
            ' Same empty rule as the URLs: a missing or empty program name keeps the current one.
            If selectSettings.xml_strRccProgram <> "" Then strRccProgram = selectSettings.xml_strRccProgram

            boolEnableBumperSwitches_ER1 = selectSettings.xml_boolEnableBumperSwitches_ER1
            frmTorreRioTop.mnuEnableBumperSwitches.Checked = boolEnableBumperSwitches_ER1

            boolEnableEvolutionIR_ER1 = selectSettings.xml_boolEnableEvolutionIR_ER1
            ' The threshold is restored without a matching control.
            intEvolution_IR_Threshold = selectSettings.xml_intEvolution_IR_Threshold

            boolEnableRangerAveraging = selectSettings.xml_boolEnableRangerAveraging

            boolRoboRealmBotSelected = selectSettings.xml_boolRoboRealmBotSelected
            boolAllowRoboRealmToControlBot = selectSettings.xml_boolAllowRoboRealmToControlBot

            ' No fallbacks for zero are applied to the power levels or the wheel separation.
            intPowerMoving = selectSettings.xml_intPowerMoving
            intPowerStopped = selectSettings.xml_intPowerStopped
            sngBotWheelSeparation = selectSettings.xml_sngBotWheelSeparation
            ' As in the Velocity menu, the planned velocity starts equal to the maximum.
            sngBotLinearVelocityMax = selectSettings.xml_sngBotLinearVelocityMax
            sngBotLinearVelocityPlanned = sngBotLinearVelocityMax
            sngSteeringBiasOffsetCorrection = selectSettings.xml_sngSteeringBiasOffsetCorrection
            ' Like strPassword, this is copied even when it is empty or missing.
            strApiPassword = selectSettings.xml_strApiPassword
            boolEnableVideo = selectSettings.xml_boolEnableVideo
            boolEnableFaceRecognition = selectSettings.xml_boolEnableFaceRecognition
            ' Restored as a plain integer, and no control is updated here.
            intVideoSource = selectSettings.xml_intVideoSource
            sngCameraOffsetDegrees = selectSettings.xml_sngCameraOffsetDegrees
            boolEnableRcc = selectSettings.xml_boolEnableRcc
            ' Written back to the arm form's field, the same place SaveSettings read it from.
            frmArm.boolEnableArm = selectSettings.xml_boolEnableArm
        Catch ex As Exception
            ' Any exception lands here. Assignments made before the failing statement stay in
            ' effect and later ones are skipped, so a bad value part-way through leaves a mix of
            ' old and new settings.
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in LoadSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Holds one snapshot of the settings for XmlSerializer. Each public property name becomes an
    ''' XML element name, so renaming a property stops older files from loading that value. An
    ''' element missing from the file leaves its field at the type default (0, False or Nothing),
    ''' which is why LoadSettings substitutes fallbacks for some numbers. XmlSerializer also needs
    ''' the parameterless constructor below.
    ''' </summary>
    Public Class BotSettings
        ''' <summary>
        ''' Each private field backs the explicit property of the same name without the leading
        ''' underscore. The auto-implemented properties at the end of the class have no field
        ''' declared here.
        ''' </summary>
        Private _xml_tmcDock As typeMapCoordinate
        Private _xml_intDockOrientation As Integer
        Private _xml_intDockTriggerPC As Integer
        Private _xml_boolDockBackIn As Boolean
        Private _xml_sngDockTriggerBot As Single
        Private _xml_boolRemoteKinect As Boolean
        Private _xml_sngKinectCalibrate As Single
        Private _xml_sngKinectCurveAdjust As Single
        ''' <summary>
        ''' Kept as a string, and LoadSettings and the convenience constructor parse it with
        ''' IPAddress.Parse. An empty string means no address was saved.
        ''' </summary>
        Private _xml_ipKinectAddress As String
        Private _xml_tmcScanVectorOffset As typeMapCoordinate
        Private _xml_intNumberOfBeams As Integer
        Private _xml_intDefaultElevation As Integer
        ''' <summary>
        ''' Same text form as the address above, parsed the same way on load.
        ''' </summary>
        Private _xml_Robot_IPAddress As String
        Private _xml_Robot_Port As Integer
        Private _xml_sngBotLinearAcceleration As Single
        Private _xml_sngBotLinearVelocity As Single
        Private _xml_sngBotAngularVelocity As Single
        Private _xml_sngBotAngularAcceleration As Single
        ''' <summary>
        ''' A 0 here means no saved default, and LoadSettings turns it into 64.
        ''' </summary>
        Private _xml_intNumberOfBeamsDefault As Integer
        Private _xml_sngLocalizationTime As Single
        Private _xml_intCompassOrientationOffset As Integer
        Private _xml_sngAngularVelocityCorrectionFactor As Single
        Private _xml_strNewsURL As String
        Private _xml_strWeatherURL As String
        Private _xml_strPassword As String
        ''' <summary>
        ''' Only the diameter is stored. LoadSettings derives the radius from it.
        ''' </summary>
        Private _xml_sngBotDiameter As Single
        Private _xml_sngCameraFOV As Single
        Private _xml_ticCameraResolution As typeImageCoordinate
        Private _xml_sngBotMovementAccuracy As Single
        Private _xml_sngCameraOffset As Single
        Private _xml_sngMaxTravel As Single
        Private _xml_sngZoom As Single
        Private _xml_sngVideoDelay As Single
        ''' <summary>
        ''' Non-positive values are replaced with 1 by LoadSettings, not by this class.
        ''' </summary>
        Private _xml_sngGridSize As Single
        Private _xml_strUnits As String
        Private _xml_tbpBotPose As typeBotPose
        ''' <summary>
        ''' Declared with upper bound 14, which gives 15 slots. Only 1 to 14 are copied in and out.
        ''' </summary>
        Private _xml_trfRangeFinders(14) As typeRangeFinder
        ''' <summary>
        ''' Sized from the global array at the moment this object is constructed, including when the
        ''' serializer constructs it during a load. The global must already be sized by then.
        ''' </summary>
        Private _xml_intRangeCorrectionFactor(UBound(intRangeCorrectionFactor)) As Integer
        ''' <summary>
        ''' Upper bound 128 gives 129 entries. The landmark setters copy into this fixed array and
        ''' never resize it.
        ''' </summary>
        Private _xml_LandMark(128) As typeLandMark
        ''' <summary>
        ''' Same 129-slot size as _xml_LandMark, filled by xml_RangeLandMark up to the bound of
        ''' tlm2DScanLandMarkArray.
        ''' </summary>
        Private _xml_RangeLandMark(128) As typeLandMark
        Private _xml_boolPCVoice As Boolean
        Private _xml_boolVoiceCommandEnable As Boolean
        Private _xml_boolShowMore As Boolean
        Private _xml_boolVerboseLogFile As Boolean
        Private _xml_boolEnableYRotation As Boolean
        Private _xml_boolSimulatedMovement As Boolean
        Private _xml_mnuEnableLocalRCC As Boolean
        Private _xml_mnuEnableGotAGlyph As Boolean
        Private _xml_mnuEnableAVM As Boolean
        Private _xml_mnuEnableLocalRR As Boolean
        Private _xml_mnuEnableBotRCC As Boolean
        Private _xml_boolViewLM As Boolean
        Private _xml_boolViewDebug As Boolean
        Private _xml_boolEnableLocalizationWhileMoving As Boolean
        Private _xml_boolEnableMidCourseCorrection As Boolean
        Private _xml_boolEnableXY_Motion As Boolean
        Private _xml_boolMute As Boolean
        Private _xml_boolLogFileEnable As Boolean
        Private _xml_boolER1Selected As Boolean
        Private _xml_boolEnableBumperSwitches_ER1 As Boolean
        Private _xml_boolEnableEvolutionIR_ER1 As Boolean
        ''' <summary>
        ''' Stored next to the boolean IR flag, with no range check in either direction.
        ''' </summary>
        Private _xml_intEvolution_IR_Threshold As Integer
        Private _xml_boolEnableRangerAveraging As Boolean
        Private _xml_boolRoboRealmBotSelected As Boolean
        Private _xml_boolAllowRoboRealmToControlBot As Boolean

#Region "Constructors"
        ' the default constructor
        Public Sub New()
        End Sub

        ' a convenient constructor
        Public Sub New(ByVal _xml_tmcDock As typeMapCoordinate, _
                       ByVal _xml_intDockOrientation As Integer, _
                       ByVal _xml_intDockTriggerPC As Integer, _
                       ByVal _xml_boolDockBackIn As Boolean, _
                       ByVal _xml_sngDockTriggerBot As Single, _
                       ByVal _xml_boolRemoteKinect As Boolean, _
                       ByVal _xml_sngKinectCalibrate As Single, _
                       ByVal _xml_sngKinectCurveAdjust As Single, _
                       ByVal _xml_ipKinectAddress As String, _
                       ByVal _xml_Robot_IPAddress As String, _
                       ByVal _xml_tmcScanVectorOffset As typeMapCoordinate, _
                       ByVal _xml_intNumberOfBeams As Integer, _
                       ByVal _xml_intDefaultElevation As Integer, _
                       ByVal _xml_Robot_Port As Integer, _
                       ByVal _xml_sngLocalizationTime As Single, _
                       ByVal _xml_intCompassOrientationOffset As Integer, _
                       ByVal _xml_sngAngularVelocityCorrectionFactor As Single, _
                       ByVal _xml_sngBotLinearAcceleration As Single, _
                       ByVal _xml_sngBotLinearVelocity As Single, _
                       ByVal _xml_sngBotAngularVelocity As Single, _
                       ByVal _xml_sngBotAngularAcceleration As Single, _
                       ByVal _xml_intNumberOfBeamsDefault As Integer, _
                       ByVal _xml_strNewsURL As String, _
                       ByVal _xml_strWeatherURL As String, _
                       ByVal _xml_strPassword As String, _
                       ByVal _xml_sngBotDiameter As Single, _
                       ByVal _xml_sngCameraFOV As Single, _
                       ByVal _xml_ticCameraResolution As typeImageCoordinate, _
                       ByVal _xml_sngBotMovementAccuracy As Single, _
                       ByVal _xml_sngCameraOffset As Single, _
                       ByVal _xml_sngMaxTravel As Single, _
                       ByVal _xml_sngGridSize As Single, _
                       ByVal _xml_sngZoom As Single, _
                       ByVal _xml_sngVideoDelay As Single, _
                       ByVal _xml_strUnits As String, _
                       ByVal _xml_tbpBotPose As typeBotPose, _
                       ByVal _xml_intRangeCorrectionFactor() As Integer, _
                       ByVal _xml_LandMark() As typeLandMark, _
                       ByVal _xml_RangeLandMark() As typeLandMark, _
                       ByVal _xml_boolPCVoice As Boolean, _
                       ByVal _xml_boolVoiceCommandEnable As Boolean, _
                       ByVal _xml_boolShowMore As Boolean, _
                       ByVal _xml_boolVerboseLogFile As Boolean, _
                       ByVal _xml_boolEnableYRotation As Boolean, _
                       ByVal _xml_boolSimulatedMovement As Boolean, _
                       ByVal _xml_mnuEnableLocalRCC As Boolean, _
                       ByVal _xml_mnuEnableGotAGlyph As Boolean, _
                       ByVal _xml_mnuAVM As Boolean, _
                       ByVal _xml_mnuEnableLocalRR As Boolean, _
                       ByVal _xml_mnuEnableBotRCC As Boolean, _
                       ByVal _xml_boolViewLM As Boolean, _
                       ByVal _xml_boolViewDebug As Boolean, _
                       ByVal _xml_boolEnableLocalizationWhileMoving As Boolean, _
                       ByVal _xml_boolEnableMidCourseCorrection As Boolean, _
                       ByVal _xml_boolEnableXY_Motion As Boolean, _
                       ByVal _xml_boolMute As Boolean, _
                       ByVal _xml_boolLogFileEnable As Boolean, _
                       ByVal _xml_boolER1Selected As Boolean, _
                       ByVal _xml_boolEnableBumperSwitches_ER1 As Boolean, _
                       ByVal _xml_boolEnableEvolutionIR_ER1 As Boolean, _
                       ByVal _xml_intEvolution_IR_Threshold As Integer, _
                       ByVal _xml_boolEnableRangerAveraging As Boolean, _
                       ByVal _xml_boolRoboRealmBotSelected As Boolean, _
                       ByVal _xml_boolAllowRoboRealmToControlBot As Boolean, _
                       ByVal _xml_boolHeroSelected As Boolean, _
                       ByVal _xml_boolGBotSelected As Boolean, _
                       ByVal _xml_strBotComName As String, _
                       ByVal _xml_intPowerMoving As Integer, _
                       ByVal _xml_intPowerStopped As Integer, _
                       ByVal _xml_sngBotWheelSeparation As Single, _
                       ByVal _xml_sngBotLinearVelocityMax As Single, _
                       ByVal _xml_sngSteeringBiasOffsetCorrection As Single, _
                       ByVal _xml_strApiPassword As String, _
                       ByVal _xml_boolEnableVideo As Boolean, _
                       ByVal _xml_boolEnableFaceRecognition As Boolean, _
                       ByVal _xml_intVideoSource As Integer, _
                       ByVal _xml_sngCameraOffsetDegrees As Single, _
                       ByVal _xml_boolEnableRcc As Boolean, _
                       ByVal _xml_boolEnableArm As Boolean)

            ' The parameters share names with the private fields and shadow them inside this
            ' constructor. The Me.xml_ assignments below are what actually fill the fields, going
            ' through the same setters as deserialization. After that, the constructor also
            ' applies the values to the module globals, so creating an instance this way changes
            ' the running settings.
            Try
                Me.xml_tmcDock = _xml_tmcDock
                Me.xml_intDockOrientation = _xml_intDockOrientation
                Me.xml_intDockTriggerPC = _xml_intDockTriggerPC
                Me.xml_boolDockBackIn = _xml_boolDockBackIn
                Me.xml_sngDockTriggerBot = _xml_sngDockTriggerBot
                Me.xml_boolRemoteKinect = _xml_boolRemoteKinect
                Me.xml_sngKinectCalibrate = _xml_sngKinectCalibrate
                Me.xml_sngKinectCurveAdjust = _xml_sngKinectCurveAdjust
                Me.xml_ipKinectAddress = _xml_ipKinectAddress
                Me.xml_Robot_IPAddress = _xml_Robot_IPAddress
                Me.xml_tmcScanVectorOffset = _xml_tmcScanVectorOffset
                Me.xml_intNumberOfBeams = _xml_intNumberOfBeams
                Me.xml_intDefaultElevation = _xml_intDefaultElevation
                Me.xml_Robot_Port = _xml_Robot_Port
                Me.xml_sngLocalizationTime = _xml_sngLocalizationTime
                Me.xml_intCompassOrientationOffset = _xml_intCompassOrientationOffset
                Me.xml_sngAngularVelocityCorrectionFactor = _xml_sngAngularVelocityCorrectionFactor
                Me.xml_sngBotLinearAcceleration = _xml_sngBotLinearAcceleration
                Me.xml_sngBotLinearVelocity = _xml_sngBotLinearVelocity
                Me.xml_sngBotAngularVelocity = _xml_sngBotAngularVelocity
                Me.xml_sngBotAngularAcceleration = _xml_sngBotAngularAcceleration
                Me.xml_intNumberOfBeamsDefault = _xml_intNumberOfBeamsDefault
                Me.xml_strNewsURL = _xml_strNewsURL
                Me.xml_strWeatherURL = _xml_strWeatherURL
                Me.xml_strPassword = _xml_strPassword
                Me.xml_sngBotDiameter = _xml_sngBotDiameter
                Me.xml_sngCameraFOV = _xml_sngCameraFOV
                Me.xml_ticCameraResolution = _xml_ticCameraResolution
                Me.xml_sngBotMovementAccuracy = _xml_sngBotMovementAccuracy
                Me.xml_sngCameraOffset = _xml_sngCameraOffset
                Me.xml_sngMaxTravel = _xml_sngMaxTravel
                Me.xml_sngGridSize = _xml_sngGridSize
                Me.xml_sngZoom = _xml_sngZoom
                Me.xml_sngVideoDelay = _xml_sngVideoDelay
                Me.xml_strUnits = _xml_strUnits
                Me.xml_tbpBotPose = _xml_tbpBotPose
                ' The setter copies by the length of the argument into the array sized from
                ' intRangeCorrectionFactor when this object was built. A longer argument throws
                ' and jumps to the Catch, which skips every later assignment, including all global
                ' updates.
                Me.xml_intRangeCorrectionFactor = _xml_intRangeCorrectionFactor
                ' The landmark setters loop to the bounds of the current global arrays, so both
                ' arguments must be at least that long.
                Me.xml_LandMark = _xml_LandMark
                Me.xml_RangeLandMark = _xml_RangeLandMark
                Me.xml_boolPCVoice = _xml_boolPCVoice
                Me.xml_boolVoiceCommandEnable = _xml_boolVoiceCommandEnable
                Me.xml_boolShowMore = _xml_boolShowMore
                Me.xml_boolVerboseLogFile = _xml_boolVerboseLogFile
                Me.xml_boolEnableYRotation = _xml_boolEnableYRotation
                Me.xml_boolSimulatedMovement = _xml_boolSimulatedMovement
                Me.xml_mnuEnableLocalRCC = _xml_mnuEnableLocalRCC
                Me.xml_mnuEnableGotAGlyph = _xml_mnuEnableGotAGlyph
                ' The parameter is named _xml_mnuAVM but fills xml_mnuEnableAVM, so keep this
                ' pairing if parameters are reordered or renamed.
                Me.xml_mnuEnableAVM = _xml_mnuAVM
                Me.xml_mnuEnableLocalRR = _xml_mnuEnableLocalRR
                Me.xml_mnuEnableBotRCC = _xml_mnuEnableBotRCC
                Me.xml_boolViewLM = _xml_boolViewLM
                Me.xml_boolViewDebug = _xml_boolViewDebug
                Me.xml_boolEnableLocalizationWhileMoving = _xml_boolEnableLocalizationWhileMoving
                Me.xml_boolEnableMidCourseCorrection = _xml_boolEnableMidCourseCorrection
                Me.xml_boolEnableXY_Motion = _xml_boolEnableXY_Motion
                Me.xml_boolMute = _xml_boolMute
                Me.xml_boolLogFileEnable = _xml_boolLogFileEnable
                Me.xml_boolER1Selected = _xml_boolER1Selected
                Me.xml_boolEnableBumperSwitches_ER1 = _xml_boolEnableBumperSwitches_ER1
                Me.xml_boolEnableEvolutionIR_ER1 = _xml_boolEnableEvolutionIR_ER1
                Me.xml_intEvolution_IR_Threshold = _xml_intEvolution_IR_Threshold
                Me.xml_boolEnableRangerAveraging = _xml_boolEnableRangerAveraging
                Me.xml_boolRoboRealmBotSelected = _xml_boolRoboRealmBotSelected
                Me.xml_boolAllowRoboRealmToControlBot = _xml_boolAllowRoboRealmToControlBot
                Me.xml_boolHeroSelected = _xml_boolHeroSelected
                Me.xml_boolGBotSelected = _xml_boolGBotSelected
                Me.xml_strBotComName = _xml_strBotComName
                Me.xml_intPowerMoving = _xml_intPowerMoving
                Me.xml_intPowerStopped = _xml_intPowerStopped
                Me.xml_sngBotWheelSeparation = _xml_sngBotWheelSeparation
                Me.xml_sngBotLinearVelocityMax = _xml_sngBotLinearVelocityMax
                Me.xml_sngSteeringBiasOffsetCorrection = _xml_sngSteeringBiasOffsetCorrection
                Me.xml_strApiPassword = _xml_strApiPassword
                Me.xml_boolEnableVideo = _xml_boolEnableVideo
                Me.xml_boolEnableFaceRecognition = _xml_boolEnableFaceRecognition
                Me.xml_intVideoSource = _xml_intVideoSource
                Me.xml_sngCameraOffsetDegrees = _xml_sngCameraOffsetDegrees
                Me.xml_boolEnableRcc = _xml_boolEnableRcc
                Me.xml_boolEnableArm = _xml_boolEnableArm

                ' From here the same values flow into the globals. This path applies no fallbacks,
                ' derives no robot radius, sends no velocity command and updates no frmDock
                ' control.
                tmcDock = Me.xml_tmcDock
                intDockOrientation = Me.xml_intDockOrientation
                intDockTriggerPC = Me.xml_intDockTriggerPC
                boolDockBackIn = Me.xml_boolDockBackIn
                sngDockTriggerBot = Me.xml_sngDockTriggerBot
                boolRemoteKinect = Me.xml_boolRemoteKinect
                sngKinectCalibrate = Me.xml_sngKinectCalibrate
                sngKinectCurveAdjust = Me.xml_sngKinectCurveAdjust
                ' With Me omitted, the name still resolves to this object's property, since the
                ' parameter carries a leading underscore.
                If Trim(xml_ipKinectAddress) <> "" Then ipKinectAddress = IPAddress.Parse(xml_ipKinectAddress.Trim)
                tmcScanVectorOffset = Me.xml_tmcScanVectorOffset
                intNumberOfBeams = Me.xml_intNumberOfBeams
                intDefaultElevation = Me.xml_intDefaultElevation

                If Trim(Me.xml_Robot_IPAddress) <> "" Then ipRobot_IPAddress = IPAddress.Parse(Me.xml_Robot_IPAddress.Trim) ' Parse converts a dotted quad string to an 32 bit address value
                intRobot_Port = Me.xml_Robot_Port

                sngBotLinearAcceleration = Me.xml_sngBotLinearAcceleration
                sngBotLinearVelocity = Me.xml_sngBotLinearVelocity
                sngBotAngularVelocity = Me.xml_sngBotAngularVelocity
                sngBotAngularAcceleration = Me.xml_sngBotAngularAcceleration
                ' Zero is kept here. Only LoadSettings replaces it with 64, and only LoadSettings
                ' floors the accelerations and grid size.
                intNumberOfBeamsDefault = Me.xml_intNumberOfBeamsDefault
                sngLocalizationTime = Me.xml_sngLocalizationTime
                intCompassOrientationOffset = Me.xml_intCompassOrientationOffset
                sngAngularVelocityCorrectionFactor = Me.xml_sngAngularVelocityCorrectionFactor

                ' Same rule as in LoadSettings: an empty or missing URL keeps the current value.
                If xml_strNewsURL <> "" Then
                    strNewsURL = xml_strNewsURL
                End If
                If xml_strWeatherURL <> "" Then
                    strWeatherURL = xml_strWeatherURL
                End If
                strPassword = xml_strPassword
                ' sngBotRadius and the near-wall threshold are not recomputed on this path.
                sngBotDiameter = xml_sngBotDiameter
                sngCameraFOV = xml_sngCameraFOV
                ticCameraResolution = xml_ticCameraResolution
                sngBotMovementAccuracy = xml_sngBotMovementAccuracy
                sngCameraOffset = xml_sngCameraOffset
                sngMaxTravel = xml_sngMaxTravel
                sngZoom = xml_sngZoom
                sngStartOfMoveDelay = xml_sngVideoDelay
                sngGridSize = xml_sngGridSize
                strUnits = xml_strUnits
                ' Only these four members are copied, so any other members of tbpBotPose keep
                ' their current values.
                tbpBotPose.Location = xml_tbpBotPose.Location
                tbpBotPose.LocationUncertainty = xml_tbpBotPose.LocationUncertainty
                tbpBotPose.Orientation = xml_tbpBotPose.Orientation
                tbpBotPose.OrientationUncertainty = xml_tbpBotPose.OrientationUncertainty

                ' Slot 0 is skipped here as well.
                For i As Integer = 1 To 14 Step 1
                    trfRangeFinders(i) = xml_trfRangeFinders(i)
                Next
                For i As Integer = 0 To UBound(intRangeCorrectionFactor) Step 1
                    intRangeCorrectionFactor(i) = xml_intRangeCorrectionFactor(i)
                Next
                ' Elements are copied into the existing global array, so the global keeps its
                ' size. LoadSettings instead makes the global refer to the object's array.
                For i As Integer = 0 To UBound(tlmLandMarkArray) Step 1
                    tlmLandMarkArray(i) = xml_LandMark(i)
                Next
                ' Same element copy as above, for the range landmark array.
                For i As Integer = 0 To UBound(tlm2DScanLandMarkArray) Step 1
                    tlm2DScanLandMarkArray(i) = xml_RangeLandMark(i)
                Next

                boolPCVoice = xml_boolPCVoice
                boolVoiceCommandEnable = xml_boolVoiceCommandEnable
                boolShowMore = xml_boolShowMore
                ' The debug flags are not switched on from the verbose setting on this path.
                boolVerboseLogFile = xml_boolVerboseLogFile
                boolEnableYRotation = xml_boolEnableYRotation
                boolSimulatedMovement = xml_boolSimulatedMovement

                boolEnableLocalRCC = xml_mnuEnableLocalRCC
                boolEnableGotAGlyph = xml_mnuEnableGotAGlyph
                boolEnableAVM = xml_mnuEnableAVM
                boolEnableLocalRR = xml_mnuEnableLocalRR
                boolEnableBotRCC = xml_mnuEnableBotRCC

                boolViewLM = xml_boolViewLM
                boolViewDebug = xml_boolViewDebug
                boolEnableLocalizationWhileMoving = xml_boolEnableLocalizationWhileMoving
                boolEnableMidCourseCorrection = xml_boolEnableMidCourseCorrection
                boolEnableXY_Motion = xml_boolEnableXY_Motion
                boolMute = xml_boolMute
                boolLogFileEnable = xml_boolLogFileEnable
                ' Only the log file and mute check marks are refreshed here. The simulated
                ' movement and bumper switch menu items are left as they are.
                frmTorreRioTop.mnuLogFileEnable.Checked = boolLogFileEnable
                frmTorreRioTop.mnuMute.Checked = boolMute
                boolER1Selected = xml_boolER1Selected
                boolEnableBumperSwitches_ER1 = xml_boolEnableBumperSwitches_ER1
                boolEnableEvolutionIR_ER1 = xml_boolEnableEvolutionIR_ER1
                intEvolution_IR_Threshold = xml_intEvolution_IR_Threshold
                boolEnableRangerAveraging = xml_boolEnableRangerAveraging
                boolRoboRealmBotSelected = xml_boolRoboRealmBotSelected
                boolAllowRoboRealmToControlBot = xml_boolAllowRoboRealmToControlBot
                boolHeroSelected = xml_boolHeroSelected
                boolGBotSelected = xml_boolGBotSelected
                ' strRccProgram has no parameter and is not applied on this path.
                strBotComName = xml_strBotComName
                intPowerMoving = xml_intPowerMoving
                intPowerStopped = xml_intPowerStopped
                sngBotWheelSeparation = xml_sngBotWheelSeparation
                sngBotLinearVelocityMax = xml_sngBotLinearVelocityMax
                ' The planned velocity starts equal to the loaded maximum, as in LoadSettings.
                sngBotLinearVelocityPlanned = xml_sngBotLinearVelocityMax
                sngSteeringBiasOffsetCorrection = xml_sngSteeringBiasOffsetCorrection
                strApiPassword = xml_strApiPassword
                boolEnableVideo = xml_boolEnableVideo
                boolEnableFaceRecognition = xml_boolEnableFaceRecognition
                intVideoSource = xml_intVideoSource
                sngCameraOffsetDegrees = xml_sngCameraOffsetDegrees
                boolEnableRcc = xml_boolEnableRcc
                frmArm.boolEnableArm = xml_boolEnableArm
            Catch ex As Exception
                ' A fixed text is logged. The object is still constructed, with whatever
                ' properties and globals were set before the failure.
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in New")
            End Try

        End Sub
#End Region

#Region "Save and Load methods"
        ' Save and Load Methods
        Public Sub SaveSettingsXml(ByVal path As String)
            ' FileMode.Create replaces any existing file of this name. Errors while opening or
            ' serializing are raised to the caller.
            ' Create the XmlSerializer to serialize 'this'
            ' object, that is initialized in its constructor
            ' with the BotSettings type.

            Dim s As New XmlSerializer(Me.GetType())

            ' Create a FileStream to write the file.
            Using fs As New FileStream(path, FileMode.Create)
                ' Use the Serialize method to write 'this' instance
                ' of the BotSettings to the file.
                s.Serialize(fs, Me)
            End Using
        End Sub

        ''' <summary>
        ''' FileMode.Open requires an existing file. If the file is missing or its XML does not
        ''' match this type, On Error Resume Next skips the failing statements and the function
        ''' returns Nothing, so callers must expect Nothing rather than an exception.
        ''' </summary>
        Public Shared Function LoadSettingsXml(ByVal path As String) As BotSettings
            ' Deserialize creates the object through the parameterless constructor, so
            ' _xml_intRangeCorrectionFactor is sized from the global at that moment. It then calls
            ' the array setters, whose loops depend on the global sizes. An error in opening the
            ' file, in the XML or in those setters is skipped by this statement, and the result
            ' keeps the function's default, Nothing. A new XmlSerializer is built on each call.
            On Error Resume Next
            ' Create the XmlSerializer to deserialize the object 
            ' based on the BotSettings type.

            Dim s As New XmlSerializer(GetType(BotSettings))

            ' Create a FileStream to read the file.
            Using fs As New FileStream(path, FileMode.Open)
                ' Use the Deserialize method to read 'this' instance
                ' of the BotSettings from the file.

                LoadSettingsXml = CType(s.Deserialize(fs), BotSettings)
            End Using
        End Function ' Load
#End Region

#Region "XML Properties"
        ''' <summary>
        ''' The explicit properties from here down store and return their fields without checks,
        ''' except the four array properties, whose setters copy element by element.
        ''' </summary>
        Public Property xml_tmcDock() As typeMapCoordinate
            Get
                Return _xml_tmcDock
            End Get
            Set(ByVal Value As typeMapCoordinate)
                _xml_tmcDock = Value
            End Set
        End Property
        Public Property xml_intDockOrientation() As Integer
            Get
                Return _xml_intDockOrientation
            End Get
            Set(ByVal Value As Integer)
                _xml_intDockOrientation = Value
            End Set
        End Property
        Public Property xml_intDockTriggerPC() As Integer
            Get
                Return _xml_intDockTriggerPC
            End Get
            Set(ByVal Value As Integer)
                _xml_intDockTriggerPC = Value
            End Set
        End Property
        Public Property xml_sngDockTriggerBot() As Single
            Get
                Return _xml_sngDockTriggerBot
            End Get
            Set(ByVal Value As Single)
                _xml_sngDockTriggerBot = Value
            End Set
        End Property
        Public Property xml_boolDockBackIn() As Boolean
            Get
                Return _xml_boolDockBackIn
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolDockBackIn = Value
            End Set
        End Property
        Public Property xml_boolRemoteKinect() As Boolean
            Get
                Return _xml_boolRemoteKinect
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolRemoteKinect = Value
            End Set
        End Property
        Public Property xml_sngKinectCalibrate() As Single
            Get
                Return _xml_sngKinectCalibrate
            End Get
            Set(ByVal Value As Single)
                _xml_sngKinectCalibrate = Value
            End Set
        End Property
        Public Property xml_sngKinectCurveAdjust() As Single
            Get
                Return _xml_sngKinectCurveAdjust
            End Get
            Set(ByVal Value As Single)
                _xml_sngKinectCurveAdjust = Value
            End Set
        End Property
        ''' <summary>
        ''' Any string is accepted and stored. IPAddress.Parse is applied by the callers, not here.
        ''' </summary>
        Public Property xml_ipKinectAddress() As String
            Get
                Return _xml_ipKinectAddress
            End Get
            Set(ByVal Value As String)
                _xml_ipKinectAddress = Value
            End Set
        End Property
        Public Property xml_tmcScanVectorOffset() As typeMapCoordinate
            Get
                Return _xml_tmcScanVectorOffset
            End Get
            Set(ByVal Value As typeMapCoordinate)
                _xml_tmcScanVectorOffset = Value
            End Set
        End Property
        Public Property xml_intNumberOfBeams() As Integer
            Get
                Return _xml_intNumberOfBeams
            End Get
            Set(ByVal Value As Integer)
                _xml_intNumberOfBeams = Value
            End Set
        End Property
        Public Property xml_intDefaultElevation() As Integer
            Get
                Return _xml_intDefaultElevation
            End Get
            Set(ByVal Value As Integer)
                _xml_intDefaultElevation = Value
            End Set
        End Property
        Public Property xml_sngLocalizationTime() As Single
            Get
                Return _xml_sngLocalizationTime
            End Get
            Set(ByVal Value As Single)
                _xml_sngLocalizationTime = Value
            End Set
        End Property
        Public Property xml_intCompassOrientationOffset() As Integer
            Get
                Return _xml_intCompassOrientationOffset
            End Get
            Set(ByVal Value As Integer)
                _xml_intCompassOrientationOffset = Value
            End Set
        End Property
        Public Property xml_sngAngularVelocityCorrectionFactor() As Single
            Get
                Return _xml_sngAngularVelocityCorrectionFactor
            End Get
            Set(ByVal Value As Single)
                _xml_sngAngularVelocityCorrectionFactor = Value
            End Set
        End Property
        Public Property xml_sngBotLinearAcceleration() As Single
            Get
                Return _xml_sngBotLinearAcceleration
            End Get
            Set(ByVal Value As Single)
                _xml_sngBotLinearAcceleration = Value
            End Set
        End Property
        Public Property xml_sngBotLinearVelocity() As Single
            Get
                Return _xml_sngBotLinearVelocity
            End Get
            Set(ByVal Value As Single)
                _xml_sngBotLinearVelocity = Value
            End Set
        End Property
        Public Property xml_sngBotAngularVelocity() As Single
            Get
                Return _xml_sngBotAngularVelocity
            End Get
            Set(ByVal Value As Single)
                _xml_sngBotAngularVelocity = Value
            End Set
        End Property
        Public Property xml_sngBotAngularAcceleration() As Single
            Get
                Return _xml_sngBotAngularAcceleration
            End Get
            Set(ByVal Value As Single)
                _xml_sngBotAngularAcceleration = Value
            End Set
        End Property
        Public Property xml_intNumberOfBeamsDefault() As Integer
            Get
                Return _xml_intNumberOfBeamsDefault
            End Get
            Set(ByVal Value As Integer)
                _xml_intNumberOfBeamsDefault = Value
            End Set
        End Property
        Public Property xml_sngCameraFOV() As Single
            Get
                Return _xml_sngCameraFOV
            End Get
            Set(ByVal Value As Single)
                _xml_sngCameraFOV = Value
            End Set
        End Property
        ''' <summary>
        ''' Returned and replaced as one value, and only its public members reach the XML.
        ''' </summary>
        Public Property xml_ticCameraResolution() As typeImageCoordinate
            Get
                Return _xml_ticCameraResolution
            End Get
            Set(ByVal Value As typeImageCoordinate)
                _xml_ticCameraResolution = Value
            End Set
        End Property
        Public Property xml_sngBotMovementAccuracy() As Single
            Get
                Return _xml_sngBotMovementAccuracy
            End Get
            Set(ByVal Value As Single)
                _xml_sngBotMovementAccuracy = Value
            End Set
        End Property
        Public Property xml_sngCameraOffset() As Single
            Get
                Return _xml_sngCameraOffset
            End Get
            Set(ByVal Value As Single)
                _xml_sngCameraOffset = Value
            End Set
        End Property
        Public Property xml_sngZoom() As Single
            Get
                Return _xml_sngZoom
            End Get
            Set(ByVal Value As Single)
                _xml_sngZoom = Value
            End Set
        End Property
        Public Property xml_sngVideoDelay() As Single
            Get
                Return _xml_sngVideoDelay
            End Get
            Set(ByVal Value As Single)
                _xml_sngVideoDelay = Value
            End Set
        End Property
        ''' <summary>
        ''' LoadSettings and the long constructor ignore empty or missing values instead of
        ''' overwriting the current URL. The weather URL below follows the same rule.
        ''' </summary>
        Public Property xml_strNewsURL() As String
            Get
                Return _xml_strNewsURL
            End Get
            Set(ByVal Value As String)
                _xml_strNewsURL = Value
            End Set
        End Property
        Public Property xml_strWeatherURL() As String
            Get
                Return _xml_strWeatherURL
            End Get
            Set(ByVal Value As String)
                _xml_strWeatherURL = Value
            End Set
        End Property
        Public Property xml_strPassword() As String
            Get
                Return _xml_strPassword
            End Get
            Set(ByVal Value As String)
                _xml_strPassword = Value
            End Set
        End Property
        Public Property xml_strUnits() As String
            Get
                Return _xml_strUnits
            End Get
            Set(ByVal Value As String)
                _xml_strUnits = Value
            End Set
        End Property
        Public Property xml_sngMaxTravel() As Single
            Get
                Return _xml_sngMaxTravel
            End Get
            Set(ByVal Value As Single)
                _xml_sngMaxTravel = Value
            End Set
        End Property
        ''' <summary>
        ''' Returned and replaced as one value. LoadSettings takes all of it, while the long
        ''' constructor copies only four members.
        ''' </summary>
        Public Property xml_tbpBotPose() As typeBotPose
            Get
                Return _xml_tbpBotPose
            End Get
            Set(ByVal Value As typeBotPose)
                _xml_tbpBotPose = Value
            End Set
        End Property
        ''' <summary>
        ''' The getter hands out the backing array itself, so callers that keep it share it with
        ''' this object.
        ''' </summary>
        Public Property xml_trfRangeFinders() As typeRangeFinder()
            Get
                Return _xml_trfRangeFinders
            End Get
            Set(ByVal Value As typeRangeFinder())
                ' The stored array must have at least 15 elements, or indexing it throws. During a
                ' load that makes the whole deserialization fail, and LoadSettingsXml returns
                ' Nothing.
                For i As Integer = 1 To 14 Step 1
                    _xml_trfRangeFinders(i) = Value(i)
                Next
            End Set
        End Property
        Public Property xml_intRangeCorrectionFactor() As Integer()
            Get
                ' As with the range finders, the getter returns the backing array, so the
                ' serializer writes one element for each slot sized at construction.
                Return _xml_intRangeCorrectionFactor
            End Get
            Set(ByVal Value As Integer())
                ' Copies by the length of Value into an array sized from the global at
                ' construction. A stored array longer than the current global throws, and the load
                ' fails.
                For i As Integer = 0 To UBound(Value) Step 1
                    _xml_intRangeCorrectionFactor(i) = Value(i)
                Next
            End Set
        End Property
        ''' <summary>
        ''' Any text is accepted here. A malformed string fails only later, when LoadSettings parses
        ''' it, and that stops the rest of the load.
        ''' </summary>
        Public Property xml_Robot_IPAddress() As String
            Get
                Return _xml_Robot_IPAddress
            End Get
            Set(ByVal Value As String)
                _xml_Robot_IPAddress = Value
            End Set
        End Property
        ''' <summary>
        ''' No range check is made on the port in either direction.
        ''' </summary>
        Public Property xml_Robot_Port() As Integer
            Get
                Return _xml_Robot_Port
            End Get
            Set(ByVal Value As Integer)
                _xml_Robot_Port = Value
            End Set
        End Property
        ''' <summary>
        ''' Only the diameter is kept. LoadSettings halves it into sngBotRadius and then uses that
        ''' radius for the near-wall threshold.
        ''' </summary>
        Public Property xml_sngBotDiameter() As Single
            Get
                Return _xml_sngBotDiameter
            End Get
            Set(ByVal Value As Single)
                _xml_sngBotDiameter = Value
            End Set
        End Property
        ''' <summary>
        ''' The class stores any value. LoadSettings replaces zero or negative sizes with 1, and the
        ''' long constructor does not.
        ''' </summary>
        Public Property xml_sngGridSize() As Single
            Get
                Return _xml_sngGridSize
            End Get
            Set(ByVal Value As Single)
                _xml_sngGridSize = Value
            End Set
        End Property
        Public Property xml_LandMark() As typeLandMark()
            Get
                ' The getter hands out the full 129-slot backing array whatever the size of the
                ' global. Slots beyond the global's bound keep whatever this object already held.
                Return _xml_LandMark
            End Get
            Set(ByVal Value As typeLandMark())
                ' The loop bound comes from the global tlmLandMarkArray, not from Value. Value
                ' needs at least that many elements, and the global may not exceed the 129 slots
                ' declared here.
                For i As Integer = 0 To UBound(tlmLandMarkArray) Step 1
                    _xml_LandMark(i) = Value(i)
                Next
            End Set
        End Property
        Public Property xml_RangeLandMark() As typeLandMark()
            Get
                ' Same as xml_LandMark: the whole 129-slot array is returned, whatever the size of
                ' tlm2DScanLandMarkArray.
                Return _xml_RangeLandMark
            End Get
            Set(ByVal Value As typeLandMark())
                ' Same rule as xml_LandMark, but bounded by tlm2DScanLandMarkArray.
                For i As Integer = 0 To UBound(tlm2DScanLandMarkArray) Step 1
                    _xml_RangeLandMark(i) = Value(i)
                Next
            End Set
        End Property
        Public Property xml_boolPCVoice() As Boolean
            Get
                Return _xml_boolPCVoice
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolPCVoice = Value
            End Set
        End Property
        Public Property xml_boolVoiceCommandEnable() As Boolean
            Get
                Return _xml_boolVoiceCommandEnable
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolVoiceCommandEnable = Value
            End Set
        End Property
        Public Property xml_boolShowMore() As Boolean
            Get
                Return _xml_boolShowMore
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolShowMore = Value
            End Set
        End Property
        Public Property xml_boolVerboseLogFile() As Boolean
            Get
                Return _xml_boolVerboseLogFile
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolVerboseLogFile = Value
            End Set
        End Property
        Public Property xml_boolEnableYRotation() As Boolean
            Get
                Return _xml_boolEnableYRotation
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableYRotation = Value
            End Set
        End Property
        Public Property xml_boolSimulatedMovement() As Boolean
            Get
                Return _xml_boolSimulatedMovement
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolSimulatedMovement = Value
            End Set
        End Property
        Public Property xml_mnuEnableLocalRCC() As Boolean
            Get
                Return _xml_mnuEnableLocalRCC
            End Get
            Set(ByVal Value As Boolean)
                _xml_mnuEnableLocalRCC = Value
            End Set
        End Property
        Public Property xml_mnuEnableGotAGlyph() As Boolean
            Get
                Return _xml_mnuEnableGotAGlyph
            End Get
            Set(ByVal Value As Boolean)
                _xml_mnuEnableGotAGlyph = Value
            End Set
        End Property
        Public Property xml_mnuEnableAVM() As Boolean
            Get
                Return _xml_mnuEnableAVM
            End Get
            Set(ByVal Value As Boolean)
                _xml_mnuEnableAVM = Value
            End Set
        End Property
        Public Property xml_mnuEnableLocalRR() As Boolean
            Get
                Return _xml_mnuEnableLocalRR
            End Get
            Set(ByVal Value As Boolean)
                _xml_mnuEnableLocalRR = Value
            End Set
        End Property
        Public Property xml_mnuEnableBotRCC() As Boolean
            Get
                Return _xml_mnuEnableBotRCC
            End Get
            Set(ByVal Value As Boolean)
                _xml_mnuEnableBotRCC = Value
            End Set
        End Property
        Public Property xml_boolViewLM() As Boolean
            Get
                Return _xml_boolViewLM
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolViewLM = Value
            End Set
        End Property
        Public Property xml_boolViewDebug() As Boolean
            Get
                Return _xml_boolViewDebug
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolViewDebug = Value
            End Set
        End Property
        Public Property xml_boolEnableLocalizationWhileMoving() As Boolean
            Get
                Return _xml_boolEnableLocalizationWhileMoving
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableLocalizationWhileMoving = Value
            End Set
        End Property
        Public Property xml_boolEnableMidCourseCorrection() As Boolean
            Get
                Return _xml_boolEnableMidCourseCorrection
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableMidCourseCorrection = Value
            End Set
        End Property
        Public Property xml_boolEnableXY_Motion() As Boolean
            Get
                Return _xml_boolEnableXY_Motion
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableXY_Motion = Value
            End Set
        End Property
        Public Property xml_boolMute() As Boolean
            Get
                Return _xml_boolMute
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolMute = Value
            End Set
        End Property
        Public Property xml_boolLogFileEnable() As Boolean
            Get
                Return _xml_boolLogFileEnable
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolLogFileEnable = Value
            End Set
        End Property
        Public Property xml_boolER1Selected() As Boolean
            Get
                Return _xml_boolER1Selected
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolER1Selected = Value
            End Set
        End Property
        Public Property xml_boolEnableBumperSwitches_ER1() As Boolean
            Get
                Return _xml_boolEnableBumperSwitches_ER1
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableBumperSwitches_ER1 = Value
            End Set
        End Property
        Public Property xml_boolEnableEvolutionIR_ER1() As Boolean
            Get
                Return _xml_boolEnableEvolutionIR_ER1
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableEvolutionIR_ER1 = Value
            End Set
        End Property
        ''' <summary>
        ''' No range check is made on the threshold.
        ''' </summary>
        Public Property xml_intEvolution_IR_Threshold() As Integer
            Get
                Return _xml_intEvolution_IR_Threshold
            End Get
            Set(ByVal Value As Integer)
                _xml_intEvolution_IR_Threshold = Value
            End Set
        End Property
        Public Property xml_boolEnableRangerAveraging() As Boolean
            Get
                Return _xml_boolEnableRangerAveraging
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolEnableRangerAveraging = Value
            End Set
        End Property
        Public Property xml_boolRoboRealmBotSelected() As Boolean
            Get
                Return _xml_boolRoboRealmBotSelected
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolRoboRealmBotSelected = Value
            End Set
        End Property
        Public Property xml_boolAllowRoboRealmToControlBot() As Boolean
            Get
                Return _xml_boolAllowRoboRealmToControlBot
            End Get
            Set(ByVal Value As Boolean)
                _xml_boolAllowRoboRealmToControlBot = Value
            End Set
        End Property
        ' Auto-implemented: each keeps its own hidden _xml_ field, and the element name is the
        ' property name as above.
        Public Property xml_boolHeroSelected As Boolean
        Public Property xml_boolGBotSelected As Boolean
        Public Property xml_strBotComName As String
        ''' <summary>
        ''' LoadSettings reads this and keeps the current program when the value is empty or
        ''' missing. The convenience constructor takes no value for it and does not apply it.
        ''' </summary>
        Public Property xml_strRccProgram As String
        Public Property xml_intPowerMoving As Integer
        Public Property xml_intPowerStopped As Integer
        Public Property xml_sngBotWheelSeparation As Single
        ''' <summary>
        ''' LoadSettings and the long constructor also copy this value into
        ''' sngBotLinearVelocityPlanned.
        ''' </summary>
        Public Property xml_sngBotLinearVelocityMax As Single
        Public Property xml_sngSteeringBiasOffsetCorrection As Single
        Public Property xml_strApiPassword As String
        Public Property xml_boolEnableVideo As Boolean
        Public Property xml_boolEnableFaceRecognition As Boolean
        Public Property xml_intVideoSource As Integer
        Public Property xml_sngCameraOffsetDegrees As Single
        Public Property xml_boolEnableRcc As Boolean
        ''' <summary>
        ''' Backs frmArm.boolEnableArm in both directions.
        ''' </summary>
        Public Property xml_boolEnableArm As Boolean

#End Region
    End Class
End Module
End Namespace
