' Holds the program-wide state that the other modules share: structures for map coordinates,
' poses, range vectors and move information, the map and particle grids, motion and scanner
' settings, and the control flags that loops poll. Nothing here runs by itself; fields take their
' starting values when the module is first used, and other code changes them afterwards.
' Initializers run top to bottom, so a field built from another, such as sngBotRadius from
' sngBotDiameter or the particle grids from intMapWidth, uses that field's starting value and not
' any later one. The collision routines read tbpBotPose, trvScanVectors, boolBotIsMoving, boolStop
' and boolShutDown from here while other code writes them.
Imports Microsoft.Kinect
Imports System.Net.Sockets
Imports System.Text


Namespace TorreRio
Public Module modPublicDeclarations

    Public intBufferSpaceMaxSize As Short

    Public Const constMaxBufferSpaceCost As Short = 32
    Public Const constMinimumBufferSpaceCost As Short = 2

    Public Structure typeImageCoordinate
        Dim X As Short
        Dim Y As Short
    End Structure
    Public ticCameraResolution As typeImageCoordinate

    ''' <summary>
    ''' Short fields limit each coordinate to -32768 through 32767; poses, the destination and the
    ''' scanner offset all use this type.
    ''' </summary>
    Public Structure typeMapCoordinate
        Dim X As Short
        Dim Y As Short
    End Structure
    Public tmcDestination As typeMapCoordinate

    Public Structure typeFaceCoordinate
        Dim X As Short
        Dim Y As Short
    End Structure
    ''' <summary>
    ''' Declared with upper bound 8, so it holds nine coordinates, indices 0 through 8.
    ''' </summary>
    Public tfcFaceCoordinate(8) As typeFaceCoordinate

    ''' <summary>
    ''' A face found in a frame: its centre, its height plus width, and the trained name.
    ''' </summary>
    Public Structure typeFaceClassifier
        Dim X As Integer
        Dim Y As Integer
        Dim intSize As Integer
        Dim strFaceName As String
    End Structure

    ''' <summary>
    ''' A Structure is copied on assignment, so subPreventCollisions can run dead reckoning on its
    ''' own copy of tbpBotPose without moving the real pose.
    ''' </summary>
    Public Structure typeBotPose
        Dim Location As typeMapCoordinate
        Dim LocationUncertainty As typeMapCoordinate
        Dim Orientation As Short
        Dim OrientationUncertainty As Short
    End Structure

    ''' <summary>
    ''' Holds fractional X and Y, unlike the Short fields of typeMapCoordinate; typeMoveInfo keeps
    ''' the starting odometry in it.
    ''' </summary>
    Public Structure typeMapOffset
        Dim X As Single
        Dim Y As Single
    End Structure

    ''' <summary>
    ''' HALT is the first member, value 0, so a typeMoveInfo starts as HALT until a move is set;
    ''' subCollisionPredictAndDetect predicts collisions only for FWD and CURVE.
    ''' </summary>
    Public Enum TypeOfMove
        HALT
        FWD
        TURN
        CURVE
    End Enum

    ''' <summary>
    ''' The move under way, set by ftnSetMoveInfo and read through ftnGetMoveInfo.
    ''' </summary>
    Public Structure typeMoveInfo
        ''' <summary>
        ''' subCollisionPredictAndDetect returns at once while this is False, and measures from
        ''' tbpBotPose to tbpTargetPose to get the distance still to go.
        ''' </summary>
        Dim boolBotIsMoving As Boolean
        Dim boolMoveCommandInProgress As Boolean
        Dim boolCourseCorrection As Boolean
        Dim tomTypeOfMove As TypeOfMove
        Dim tbpStartingPose As typeBotPose
        Dim tbpTargetPose As typeBotPose
        Dim sngBotLinearVelocity As Single
        Dim timeMoveCommandSent As Date
        Dim tmoStartingOdometry As typeMapOffset
    End Structure
    Public tmiMoveInfo As typeMoveInfo
    Public tomTypeOfMovePlanned As TypeOfMove = TypeOfMove.HALT
    Public tbpStartingPosePlanned As typeBotPose
    Public tbpTargetPosePlanned As typeBotPose

    ''' <summary>
    ''' sngAngle is in degrees and goes through ftnDegreeToRadian before use; sngRange is compared
    ''' against the inch limits intScanVectorsMinRangeInches and intScanVectorsMaxRangeInches.
    ''' </summary>
    Public Structure typeRangeVector
        Dim sngAngle As Single
        Dim sngRange As Single
    End Structure

    Public Structure typeImageRecognized
        Dim Name As String
        Dim intNumber As Short
        Dim intPixelX As Short
        Dim intPixelY As Short
        Dim Range As Single
        Dim sngRange As Single
        Dim intFeaturesMatched As Short
        Dim sngYRotation As Single
    End Structure


    Public Const constDestinationCost As UShort = 4096

    ''' <summary>
    ''' 65535 is UShort.MaxValue, the largest value a cell of intPathArray can hold, so no path cost
    ''' above it can be stored.
    ''' </summary>
    Public Const constMaxPathCost As UShort = 65535

    ''' <summary>
    ''' The live pose: the collision code reads its Location and replaces it with the pose
    ''' ftnBotStop returns.
    ''' </summary>
    Public tbpBotPose As typeBotPose
    Public intDrivingSequenceNumber As Short
    Public timeMoveCommandSent As Date
    Public timeDrivingStarted As Date

    Public tbpStartingPose As typeBotPose

    ''' <summary>
    ''' The target subPreventCollisions measures against and passes to
    ''' ftnLocalizeUsingDeadReckoning.
    ''' </summary>
    Public tbpTargetPoseGlobal As typeBotPose

    Public Class typeSocketClass
        Public workSocket As Socket = Nothing
        Public Const BufferSize As Integer = 4096
        ''' <summary>
        ''' BufferSize is an upper bound, so the buffer has 4097 bytes; each instance gets its own
        ''' buffer and StringBuilder from these initializers.
        ''' </summary>
        Public byteReceiveBuffer(BufferSize) As Byte
        Public sbReceivedData As New StringBuilder
    End Class

    Public Class typeSocketClass_SmallBuffer
        Public workSocket As Socket = Nothing
        Public Const BufferSize As Integer = 64
        ''' <summary>
        ''' Same rule as the larger class: 64 as the upper bound gives 65 bytes.
        ''' </summary>
        Public byteReceiveBuffer(BufferSize) As Byte
        Public sbReceivedData As New StringBuilder
    End Class


    Public Const constER1FwdHysterises As Short = 1
    Public Const constER1TurnHysterises As Short = 3

    Public Const constMaxTurnsWithLocalization As Short = 2
    Public Const constVisualProcessingDelay As Double = 0.9

    Public Const constIR_MaxRange As Integer = 80

    ''' <summary>
    ''' tsrSlamRecords(constSlamRecordLength) therefore holds 21 records, indices 0 through 20.
    ''' </summary>
    Public Const constSlamRecordLength As Integer = 20

    ''' <summary>
    ''' Created when the module initializes; a Bitmap of this size defaults to 32-bit ARGB, about 4
    ''' MB, and bmpSlamMap takes the same.
    ''' </summary>
    Public bmpMap As New Bitmap(1024, 1024)
    Public strUnits As String = "inch"

    ''' <summary>
    ''' Sized from the literals 400 and 300, so each of these grids has 401 by 301 cells and does
    ''' not follow intMapWidth or intMapHeight.
    ''' </summary>
    Public byteNavigationMap(400, 300) As Byte
    Public byteDistanceFromWallArray(400, 300) As Byte
    Public boolCompassIsSuspect(400, 300) As Boolean

    ''' <summary>
    ''' Map size in cells, set when the map opens; the grids below are sized again from it then.
    ''' The per-particle grids take the particle number first.
    ''' </summary>
    Public intMapWidth As Integer = 400
    Public intMapHeight As Integer = 300
    Public strMapFileName As String = "TorreRio_Map.bmp"
    Public boolMapLocked As Boolean = False
    ''' <summary>
    ''' Used as an upper bound, so each per-particle array has 33 slots, 0 through 32.
    ''' </summary>
    Public Const intParticles As Integer = 32
    Public intBestParticle As Integer = 0
    Public tbpParticlePose(intParticles) As typeBotPose
    Public sngPoseError(intParticles) As Single
    ''' <summary>
    ''' At the starting map size each of these three grids has 33 × 401 × 301 = 3,983,133 cells; the
    ''' Integer grid alone takes about 16 MB.
    ''' </summary>
    Public boolOccupiedCell(intParticles, intMapWidth, intMapHeight) As Boolean
    Public byteParticleMapOccupencyOdds(intParticles, intMapWidth, intMapHeight) As Byte
    Public intDistanceFromWallSquaredArray(intParticles, intMapWidth, intMapHeight) As Integer
    Public boolGreySpace(intMapWidth, intMapHeight) As Boolean
    Public boolNoGo(intMapWidth, intMapHeight) As Boolean
    ''' <summary>
    ''' intSquareDistanceArray(dx, dy) = dx * dx + dy * dy, filled by subRecalculateVariables.
    ''' </summary>
    Public intSquareDistanceArray(,) As Integer

    Public sngGridSize As Single = 1.0
    Public sngZoom As Single = 1.0

    Public boolShowMore As Boolean = True
    ''' <summary>
    ''' Starts True, so by default subCollisionPredictAndDetect never calls ftnCheckForCollision.
    ''' </summary>
    Public boolER1Selected As Boolean = True
    Public boolHeroSelected As Boolean = False
    Public boolGBotSelected As Boolean = False
    Public boolRoboRealmBotSelected As Boolean = False
    Public strBotComName As String = "COM1"
    ''' <summary>
    ''' With 17 the radius is 8.5: collision prediction counts a beam only when its sideways offset
    ''' from the centre is under 8.5, and subtracts 8.5 from its forward distance to get the gap in
    ''' front.
    ''' </summary>
    Public sngBotDiameter As Single = 17
    ''' <summary>
    ''' Computed at module initialization and again by subRecalculateVariables whenever
    ''' sngBotDiameter changes.
    ''' </summary>
    Public sngBotRadius As Single = sngBotDiameter / 2
    ''' <summary>
    ''' Squared clearances in cells, set by subRecalculateVariables: the bot radius, then a path's
    ''' safe, safer and totally safe distances from a wall.
    ''' </summary>
    Public sngBotRadiusSquared As Single
    Public intSafeDistanceFromWallSquared As Integer
    Public intSaferDistanceFromWallSquared As Integer
    Public intTotallySafeDistanceFromWall As Integer
    Public intTotallySafeDistanceFromWallSquared As Integer
    Public sngCameraOffset As Single = -2.0
    Public sngCameraFOV As Single = 42

    Public boolEnableRangerAveraging As Boolean = False
    Public boolEnableBumperSwitches_ER1 As Boolean = True
    Public boolEnableEvolutionIR_ER1 As Boolean = False

    ''' <summary>
    ''' Sized again from the map size when the map opens. Each dimension gets one extra index.
    ''' </summary>
    Public intPathArray(intMapWidth, intMapHeight) As UShort

    ''' <summary>
    ''' Evaluated once at initialization from sngBotRadius; the Double result is rounded into a
    ''' Byte, and a value outside 0 to 255 would throw while the module initializes.
    ''' </summary>
    Public byteNoGoNearWallSpaceThreshold As Byte = 32 - ftnMapUnitsToInches(sngBotRadius) - 0.5


    '  Original parameters:  50,20,70.  Good for close path
    '  Parameters here should match parameters in AndroidConfig.h

    '  Motor General
    Public sngBotLinearVelocity As Single = 20.0
    Public sngBotLinearVelocityMax As Single = 20.0
    Public sngBotLinearVelocityPlanned As Single = 20.0
    '     Percent of full motor power while moving and while holding still
    Public intPowerMoving As Integer = 60
    ''' <summary>
    ''' The power passed to ftnBotStop when a collision is predicted.
    ''' </summary>
    Public intPowerStopped As Integer = 6
    '     cm
    Public sngBotWheelSeparation As Single = 38
    ''' <summary>
    ''' Declared Integer despite its prefix, so a fractional correction is rounded to a whole
    ''' number.
    ''' </summary>
    Public sngSteeringBiasOffsetCorrection As Integer = 0
    Public sngBotLinearVelocityXY As Single = 20.0
    Public sngBotLinearAcceleration As Single = 70.0
    ''' <summary>
    ''' These acceleration values are computed once from the starting inputs: 20 / 70 ≈ 0.286 s, and
    ''' 70 × 0.286² / 2 ≈ 2.86 before ftnCmToMapUnits. Reassigning velocity or acceleration later
    ''' does not recompute them, and the XY pair is built from the same inputs, so it starts equal
    ''' to the non-XY values.
    ''' </summary>
    Public sngBotLinearAccelerationTime As Single = sngBotLinearVelocity / sngBotLinearAcceleration              'sApUn
    Public sngBotLinearAccelerationDistance As Single = ftnCmToMapUnits(sngBotLinearAcceleration * sngBotLinearAccelerationTime * sngBotLinearAccelerationTime / 2)             'sApUn
    Public sngBotLinearAccelerationTimeXY As Single = sngBotLinearVelocity / sngBotLinearAcceleration              'sApUn
    Public sngBotLinearAccelerationDistanceXY As Single = ftnCmToMapUnits(sngBotLinearAcceleration * sngBotLinearAccelerationTime * sngBotLinearAccelerationTime / 2)             'sApUn
    Public sngBotAngularVelocity As Single = 30.0
    Public sngBotAngularAcceleration As Single = 40.0
    ''' <summary>
    ''' Starts at 30 / 40 = 0.75 s, which gives an angular acceleration distance of 40 × 0.75² / 2 =
    ''' 11.25.
    ''' </summary>
    Public sngBotAngularAccelerationTime As Single = sngBotAngularVelocity / sngBotAngularAcceleration            'sApUs
    '  Distance is specified in cm.  Be sure to change to map units
    Public sngBotAngularAccelerationDistance As Single = (sngBotAngularAcceleration * sngBotAngularAccelerationTime * sngBotAngularAccelerationTime / 2)          'sApUs
    '  Fudge Factor to improve angular movement. =1 if no rotation correction needed
    Public sngAngularVelocityCorrectionFactor As Single = 0.65
    '     A percentage
    Public sngBotMovementAccuracy As Single = 0.65

    '  Communications:
    '  Socket communications
    Public ipRobot_IPAddress As Net.IPAddress = System.Net.IPAddress.Parse("192.168.10.150".Trim)

    Public intRobot_Port As Integer = 9000
    Public intLocalRccPort As Integer = 9200
    Public strPassword As String = "Password"
    '   Controls and Status
    Public boolStop As Boolean = False
    Public boolPause As Boolean = False
    ''' <summary>
    ''' When True, both collision routines skip their checks.
    ''' </summary>
    Public boolSimulatedMovement As Boolean = False
    ''' <summary>
    ''' subPreventCollisions checks for obstacles only while this and boolBotIsMoving are both True.
    ''' </summary>
    Public boolDrivingToDestination As Boolean = False
    Public sngMaxTravel As Single = 72
    Public sngMaxTravel_i As Single = 72

    ''' <summary>
    ''' Latches: subCollisionPredictAndDetect calls ftnCheckForCollision only while this is False,
    ''' so once it is set, later scans skip the bumper check until something resets it.
    ''' </summary>
    Public boolCollisionDetected As Boolean = False
    Public boolPoseConfirmedAfterCollision As Boolean = True
    Public boolCollisionDetectionEnable As Boolean = True
    Public byteCollisionCode As Byte = 7
    Public byteCollisionCode_API As Byte = 7
    Public intLastCollisionSequenceNumber As Short = 0
    ''' <summary>
    ''' subPreventCollisions acts only on the exact strings "Fwd" and "XY", and logs its
    ''' obstacle-check count only after a "Fwd" move.
    ''' </summary>
    Public strTypeOfMove As String = ""
    ''' <summary>
    ''' Held True only around the ftnBotStop call in subCollisionPredictAndDetect, then cleared.
    ''' </summary>
    Public boolCollisionPredicted As Boolean = False
    Public boolEnableMidCourseCorrection As Boolean = True
    Public boolEnableXY_Motion As Boolean = False

    '   Landmark data
    '  Build a list of Landmark data.  
    Public Structure typeLandMark
        Dim LandMarkName As String
        Dim LandMarkLocation As typeMapCoordinate
        Dim intLandMarkHeight As Short
        Dim LandMarkValidRegion As Rectangle
        Dim LandMarkRecognized As Integer
        Dim LandMarkValid As Integer
    End Structure
    'LandMark Array.  Zeroth element is for beasting out conditions.  
    Public tlmLandMarkArray(128) As typeLandMark
    ''' <summary>
    ''' Upper bound 128 gives 129 entries, the same as tlmLandMarkArray.
    ''' </summary>
    Public tlm2DScanLandMarkArray(128) As typeLandMark

    Public strAPIPasswordReceived As String = ""
    Public strApiPassword As String = "Password"
    Public boolApiShutDown As Boolean = False
    Public boolApiQuit As Boolean = False
    Public boolApiTakePhoto As Boolean = False
    Public boolLocalizationInProgress As Boolean = False
    Public boolEnableLocalizationWhileMoving As Boolean = True

    Public intCollisions As Short = 0

    ''' <summary>
    ''' Polled every 100 ms by subPreventCollisions, which after predicting a collision waits until
    ''' this turns False or boolStop is set.
    ''' </summary>
    Public boolBotIsMoving As Boolean = False
    Public intMovementsSinceLocalization As Short = 0

    Public sngLaptopBatteryPercent As Single = 999
    Public intApiUncertainty As Short = 9999
    Public intApiOrientation As Short = 0

    Public sngStartOfMoveDelay As Single = 0.0
    Public sngLocalizationTime As Single = 10

    '   Enable debug communications through the normal direct wireless comm on port 1024
    Public boolEnableLocalRCC As Boolean = False
    Public boolEnableLocalRR As Boolean = False
    Public boolEnableBotRCC As Boolean = False
    Public boolEnableYRotation As Boolean = False
    Public boolEnableGotAGlyph As Boolean = True
    Public boolEnableAVM As Boolean = False
    Public boolEnableRcc As Boolean = False
    '   The Robot Control Center program ftnStartRcc starts
    Public strRccProgram As String = "er1"
    Public booRccConnected As Boolean = False
    Public boolEnableCourseCorrection As Boolean = True
    Public boolEnableRBPF As Boolean = False

    '   Number of installed range finders
    Public intHighestEnabledRangerNumber As Short = 14
    Public boolRangersAreEnabled As Boolean = False

    ''' <summary>
    ''' Upper bound 128 gives 129 range finders.
    ''' </summary>
    Public trfRangeFinders(128) As typeRangeFinder
    Public intAnalogReading As Integer = 0

    Public intNumberOfEnabledRangers As Short = 4
    Public intEvolution_IR_Threshold As Integer = 94


    ''' <summary>
    ''' Upper bound 512 gives 513 entries.
    ''' </summary>
    Public intRangeCorrectionFactor(512) As Integer

    Public boolRangeReadingsAreFresh As Boolean = False

    '   Virtual Rangers.   These need to be derived from the Xbox Kinect Camera

    '   Get range finder information.
    Public Structure typeRangeFinder
        Dim boolEnable As Boolean
        Dim intOffset As typeMapCoordinate
        Dim intOrientation As Short
        Dim intType As Short
        Dim sngRange As Single
        Dim sngMaxRange As Single
        Dim intCalibrate As Short
    End Structure

    '   SLAM Records

    Public tsrSlamRecords(constSlamRecordLength) As typeSlamRecords
    Public boolSlam As Boolean = False
    Public bmpSlamMap As New Bitmap(1024, 1024)

    'This array contains information about all motor, servo, ranger, and sensor conditions
    '     at the time the image was taken
    Public Structure typeSlamRecords
        'Virtual Rangers
        Public trfRangeFinders() As typeRangeFinder
        'Heading and Battery charge
        Public intCompass As Integer
        ''' <summary>
        ''' Array fields of a Structure start as Nothing, so each record's arrays must be allocated
        ''' before they are indexed, and copying a record copies only the array references.
        ''' </summary>
        Public tirImageRecognized() As typeImageRecognized
        Public byteNavigationMap(,) As Byte
        Public tbpBotPose As typeBotPose
        Public strdriveInstruction As String
    End Structure


    '   Allow/disable RoboRealm control of bot
    Public boolAllowRoboRealmToControlBot As Boolean = False
    Public boolAllowRRToControlBotIsActive As Boolean = False

    Public boolViewLM As Boolean = True
    Public boolViewDebug As Boolean = True
    Public boolSettingsChanged As Boolean = False
    Public boolMute As Boolean = False
    Public boolShutDown As Boolean = False
    Public boolBotConnected As Boolean = False
    Public boolLocalRCCConnected As Boolean = False
    Public boolRRConnected As Boolean = False
    Public boolSend_Complete As Boolean = True
    ''' <summary>
    ''' The format {0, -35} left-aligns the text and pads it with spaces to 35 characters; under {0,
    ''' -15}, "   --   " (8 characters) gains 7 trailing spaces.
    ''' </summary>
    Public strStatusDriving As String = String.Format("{0, -35}", "Waiting for command:     ")
    Public strStatusCommunications As String = String.Format("{0, -35}", "Coms:     ")
    Public strStatusBotVoltage As String = String.Format("{0, -15}", "   --   ")
    Public strStatusLaptopVoltage As String = String.Format("{0, -20}", "   --   ")
    Public strStatusMouseCoordinates As String = String.Format("{0, -15}", "    x,y    ")
    Public strStatusAPIMessage As String = String.Format("{0, -45}", "API: Not connected          ")
    Public strStatusMapContents As String = String.Format("{0, -15}", "   --   ")
    '   Dock the robot
    Public boolDock As Boolean = False
    Public boolDocked As Boolean = False
    Public tmcDock As typeMapCoordinate
    Public intDockOrientation As Short = 0
    Public boolDockBackIn As Boolean = False
    Public intDockTriggerPC As Short = 30
    Public sngDockTriggerBot As Single = 11

    '   Car battery 3000 = 12.0 minutes
    Public sngBotBatteryVoltage As Single = 2000

    '   Bot Vision IP Address:
    Public K_Sensor As KinectSensor
    Public boolKinectConnected As Boolean = False
    Public tmcAccelerometerDistance As typeMapCoordinate
    Public ipKinectAddress As Net.IPAddress = System.Net.IPAddress.Parse("192.168.001.100".Trim)
    Public sngKinectCalCoefficients(128) As Single
    Public sngKinectCalibrate As Single = 1
    Public sngKinectCurveAdjust As Single = 0
    Public boolRemoteKinect As Boolean = True
    Public intDefaultElevation As Short = 10

    Public Const constGotAKinectDelay As Short = 0

    ''' <summary>
    ''' One Dim declares all three as typeVector4.
    ''' </summary>
    Public tv4AccelerometerAverage, tv4AccelerometerDistance, tv4AccelerometerOffset As typeVector4
    Public Structure typeVector4
        Dim W As Double
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure

    ''' <summary>
    ''' Three elements, indices 0 through 2.
    ''' </summary>
    Public gravity() As Double = {0.0, 0.0, 0.0}


    Public strFaceLocationX As String
    Public intAudioAngle As Short
    Public intAudioAngleLatch As Short

    ''' <summary>
    ''' Starts unsignalled; each Set releases one waiting thread and the event resets itself, so two
    ''' Sets before any wait count as one.
    ''' </summary>
    Public evntVectorsAreFresh As New Threading.AutoResetEvent(False)


    '   Used in debug module
    Public sngOneInch As Single = ftnInchesToMapUnits(1)
    ''' <summary>
    ''' These conversions run once at module initialization, with whatever scale ftnInchesToMapUnits
    ''' uses at that moment.
    ''' </summary>
    Public sngTwoInches As Single = ftnInchesToMapUnits(2)
    Public sngThreeInches As Single = ftnInchesToMapUnits(3)
    Public sngFourInches As Single = ftnInchesToMapUnits(4)
    Public sngFiveInches As Single = ftnInchesToMapUnits(5)
    Public sngSixInches As Single = ftnInchesToMapUnits(6)
    Public sngTenInches As Single = ftnInchesToMapUnits(10)
    Public sngFifteenInches As Single = ftnInchesToMapUnits(15)
    Public sngTwentyFiveInches As Single = ftnInchesToMapUnits(25)
    ''' <summary>
    ''' Both collision routines scale this by sngBotLinearVelocity / 50: at the default 20 the
    ''' look-ahead is 40 × 0.4 = 16 inches' worth, and subPreventCollisions scales sngSixInches the
    ''' same way to 2.4.
    ''' </summary>
    Public sngfortyInches As Single = ftnInchesToMapUnits(40)
    Public sngSixtyFiveInches As Single = ftnInchesToMapUnits(65)


    ''' <summary>
    ''' Five inches' worth, so the 1.5- and 2-sigma values are 7.5 and 10 inches' worth; the squared
    ''' and grid values below start at zero until assigned.
    ''' </summary>
    Public sngOneSigma As Single = ftnInchesToMapUnits(5)
    Public sngOneDotFiveSigma As Single = 1.5 * sngOneSigma
    Public sngTwoSigma As Single = 2.0 * sngOneSigma
    Public sngOneSigmaSquared As Single
    Public sngTwoInchesGrid As Single
    Public sngTenInchesGrid As Single


    ''' <summary>
    ''' trvScanVectors(640) has 641 slots, so a full 640-beam scan fits, indices 0..639.
    ''' </summary>
    Public intNumberOfBeamsDefault As Short = 128
    Public intNumberOfBeams As Short = 128
    Public trvScanVectors(640) As typeRangeVector
    ''' <summary>
    ''' Scan ranges are kept between 20 and 177 inches unless a scanner sets its own.
    ''' </summary>
    Public intScanVectorsMaxRangeInches As Short = 177
    ''' <summary>
    ''' A beam counts in collision prediction only when its range lies strictly between this and the
    ''' maximum, so a reading of exactly 20 or 177 is ignored.
    ''' </summary>
    Public intScanVectorsMinRangeInches As Short = 20
    Public boolURGConnected As Boolean = False
    Public boolUrgLaserOn As Boolean = False
    Public boolBeamsSetToMax As Boolean = False
    Public boolShowGreenVectors As Boolean = False
    Public sngScanFOV As Single = 58.5
    Public intScanOffsetDegrees As Integer = 0
    ''' <summary>
    ''' Stride of the collision-prediction loop over beams 0 to 639: 1 checks all 640 and 2 checks
    ''' 320; it must stay positive for that loop to advance.
    ''' </summary>
    Public intBeamStep As Integer = 1
    Public intHeadAngle As Integer = 0
    Public intScannerDelay As Integer = 0
    Public sngScannerCalCoefficients(640) As Single
    ''' <summary>
    ''' X is the scanner's offset forward of the bot centre and Y its offset to the side of positive
    ''' beam angles; collision prediction adds both to each beam's projected point.
    ''' </summary>
    Public tmcScanVectorOffset As typeMapCoordinate

    Public sngSineLookupTable(3600), sngCoSineLookupTable(3600) As Single


    Public strNewsURL As String = "http://www.npr.org/player/v2/mediaPlayer.html?action=1&t=4&islist=false"

    Public strWeatherURL As String = "http://weather.yahooapis.com/forecastrss?w=743&u=c"

    Public boolPCVoice As Boolean = True

    '   Video and face recognition
    Public boolEnableVideo As Boolean = False
    Public boolVideoStarted As Boolean = False
    Public boolEnableFaceRecognition As Boolean = False
    Public boolTrained As Boolean = False
    Public strPersonName As String = ""
    Public intVideoSource As Integer = 0
    Public sngCameraOffsetDegrees As Single = 0

    Public boolVoiceCommandEnable As Boolean = True

    '       Compiler constants
    Public Const constCompile2dSpike As Object = False
    Public Const constCompile2dAccelerometer As Object = False
    Public Const constCompile2dMoving As Object = False
    Public boolVerboseLogFile As Boolean = False

    Public boolDebugDrive As Boolean = False
    Public boolDebugLWM As Boolean = False
    ''' <summary>
    ''' Gates the "Checked for Obstacles" log line that subPreventCollisions writes after a "Fwd"
    ''' move.
    ''' </summary>
    Public boolDebugObstacle As Boolean = False
    Public boolDebugER1IF As Boolean = False
    Public boolDebugAPI_IF As Boolean = False
    Public boolDebugOdometry As Boolean = False
    Public boolDebugLocalize2D As Boolean = False
    Public boolDebugKinect As Boolean = False
    Public boolDebugDock As Boolean = False
    Public boolDebugCompass As Boolean = False
    Public boolDebugPath As Boolean = False
    Public boolDebugCollision As Boolean = False
    Public boolDebugSpeech As Boolean = False
    Public boolDebugArm As Boolean = False
    Public boolDebugCC As Boolean = False
    Public boolDebugDR As Boolean = False
    Public boolDebugGBotIF As Boolean = False
    Public boolDebugHero As Boolean = False
    Public boolDebugRBPF As Boolean = False
    Public boolDebugURG As Boolean = False
    Public boolLogFileEnable As Boolean = True


    Public intCompassOrientation As Short = 0
    Public intCompassOrientationUncertainty As Integer = 16
    Public intCompassOrientationOffset As Integer = 0
    Public boolCompassAttached As Boolean = False

    '   Distance compensation (frmDistanceComp): distance travelled = x2 * d^2 + x1 * d + x0 for a
    '   commanded distance d (modIF_Hero_Top.ftnFwdCorrectionFactor). 0, 1, 0 means no correction.
    Public sngDistanceCorrectionCoeff_x0 As Single = 0
    Public sngDistanceCorrectionCoeff_x1 As Single = 1
    Public sngDistanceCorrectionCoeff_x2 As Single = 0

End Module
End Namespace
