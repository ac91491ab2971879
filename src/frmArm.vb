Imports System.IO.Ports
Imports System.Threading
Imports System.Math
Imports Emgu.CV

Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base Dispose always runs, even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents updnShoulderBaseY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents updnShoulderSpringFactor As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents updnElbowSpringFactor As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label

    '
    ' Release 2.4  June 28, 2012
    '
    '
    'This class communicates with the arm controller
    'Here is some useful info for the SmartArm Controller:
    'Realease the firmware in 'Safe Mode' so as not to damage the servos
    'Smart Arm 2 Standard
    'Servo 1 - Base                  Dynamixel Servo AX-12
    'Servo 2 - Right shoulder        Dynamixel
    'Servo 3 - Left shoulder         Dynamixel
    'Servo 4 - Right elbow           Dynamixel
    'Servo 5 - Left elbow            Dynamixel
    'Servo 6 - Wrist Rotate          Dynamixel
    'Servo 7 - Gripper               Dynamixel AX-12
    'Dynamixel Servo Protocol structure
    '0xFF  0xFF  ID  LENGTH  INSTRUCTION PARAMETER1...PARAMETER N CHECKSUM
    '0XFF  0XFF  Two 0xFF bytes begin a communciation packet
    'ID ID of the unit that processed trhe packet
    '(NOTE: There exists in theory a broadcast ID that every servo must
    ' respond to no mattet what it's own ID. See documentation
    ' In practice broadcast mode commands have not worked with the
    ' controller we are currently using.
    'LENGTH Equal to number of parameters + 2
    ' INSTRUCTION Instruction for the servo to processed
    ' PARAMETER 1..N Used only if there are additional instructions needed.
    ' CHECKSUM=~(ID + LENGTH + INSTRUCTION + PARAMETER1 + .... PARAMETER N)
    '
    'STANDARD COMMANDS
    '
    'Packet length
    Public Const MAXNUM_TXPARAM As Integer = 150
    ''' <summary>
    ''' These are upper limits on parameter counts in one packet. LENGTH is the parameter count plus
    ''' 2.
    ''' </summary>
    Public Const MAXNUM_RXPARAM As Integer = 60
    '
    'Servo Protocol Broadcast ID
    Public Const BROADCAST_ID As Integer = 254
    '
    'Servo Protocol Instruction Set - Used to talk directly to the servos
    Public Const INST_PING As Integer = 1           'Ping instruction: ID of the servo that responds
    Public Const INST_READ As Integer = 2           'Read RAM and Registers
    Public Const INST_WRITE As Integer = 3          'Write RAM and Registers
    Public Const INST_REG_WRITE As Integer = 4
    Public Const INST_ACTION As Integer = 5         'Action instruction acivate the servo
    Public Const INST_RESET As Integer = 6          'Reset servo to factory pretty much unused
    Public Const INST_SYNC_WRITE As Integer = 131   'Pretty much unused
    '
    'Bits in returned errors
    Public Const ERRBIT_VOLTAGE As Integer = 1        'Set to 1 if voltage too low
    Public Const ERRBIT_ANGLE As Integer = 2          'Set to 1 if goal angle is out of range
    Public Const ERRBIT_OVERHEAT As Integer = 4       'Servo temperature reset
    Public Const ERRBIT_RANGE As Integer = 8          'Set to 1 if parameter is out of range
    Public Const ERRBIT_CHECKSUM As Integer = 16      'Set to 1 if checksum is incorrect
    Public Const ERRBIT_OVERLOAD As Integer = 32      'Set to1 if max torque is too low
    Public Const ERRBIT_INSTRUCTION As Integer = 64   'Set to 1 if bad instruction sent to servo
    '
    'Communication packet sending and receiving error codes
    Public Const COMM_TXSUCCESS As Integer = 0      'Code if communication packet was sent to servo
    Public Const COMM_RXSUCCESS As Integer = 1      'Code if reply came from servo
    Public Const COMM_TXFAIL As Integer = 2         'Code if communication packet could not be sent
    Public Const COMM_RXFAIL As Integer = 3         'Code if reply did not come from servo
    Public Const COMM_TXERROR As Integer = 4        'Code if communication packet was incorrect
    Public Const COMM_RXWAITING As Integer = 5      'Code if the packet is still waiting to come in
    Public Const COMM_RXTIMEOUT As Integer = 6      'Code if enough time has gone by and no pack has returned
    Public Const COMM_RXCORRUPT As Integer = 7      'Code if packet is corrupted
    '
    Public Shared boolArmConnected As Boolean
    '
    Public Shared boolLocationFocused As Boolean = False
    Private boolArmAlreadyClosed As Boolean = False
    Private boolMouseDown As Boolean = False
    Private boolTorqueEnabled As Boolean
    Private imageObject As Image
    Public Shared boolGetObjectBusy As Boolean = False
    Private strPreviousCalling As String = ""
    Public boolGetArmAccessBusy As Boolean = False

    Private sngShoulderDeflection As Single = 0, sngElbowDeflection As Single = 0
    Private Const constMaxJointAngle As Integer = 115
    ' Calculate joint coordinates
    Private Const constShoulderToElbow As Integer = 175
    Private Const constElbowToWristR As Integer = 67
    Private Const constWristROffset As Integer = 30
    Private Const constWristRToWrist As Integer = 0
    Private Const constWristToGripperEnd As Integer = 140
    '
    Private Const constBaseAngleYZ As Integer = 0
    ''' <summary>
    ''' Public so the shoulder base position can be set from outside. Its Y and Z are the values
    ''' used in the arm coordinate frame.
    ''' </summary>
    Public intShoulderBaseY_mm As Integer = 50, intShoulderBaseZ_mm As Integer = 355
    ' Camera position from the wrist (mm) and its tilt (degrees)
    Public intCameraY_mm As Integer = 0, intCameraZ_mm As Integer = 0, intCameraTiltAngle As Integer = 0
    ' Held while one caller talks to the servo bus (subGetArmAccess)
    Private boolArmInterfaceBusy As Boolean = False
    '
    'Calculate arm weakness
    Private Const constArmLength_mm As Integer = 175 + 67 + 140
    'Possible values 0 to 1000
    Public sngArmShoulderSpringFactor As Single = 0, sngArmElbowSpringFactor As Single = 0
    '
    'Arm Object Database
    Public Shared taoObjectArray(32) As typeArmObject
    '
    Public Shared timeJointMove(9) As DateTime
    '
    ' Arm control variables
    ' Define Arm Geometry and Coordinate System
    '
    'The following angles define the current angular position of all the arm joints
    Public Shared taaArmAngles As typeArmAngles
    'The following is used for moving multiple joints at a time
    Public Shared tjcJointCoordinates As typeJointCoordinate
    ''' <summary>
    ''' The gripper open and closed angles bound the gripper travel. Test 2 uses the open angle when
    ''' it homes the joints.
    ''' </summary>
    Public sngGripperOpenAngle As Single = 0
    Public sngGripperClosedAngle As Single = 64
    Public Shared taaNewArmAngles As New typeArmAngles
    '
    '---------------------------------------------------------------------------
    'Constants for writing and reading data to the serial port
    Private Const constDefaultBaudNum As Byte = 1
    'Dynamixel Bit Table Address represent memory space that can be written to
    '----Addresses having RAM  define current motor position and status  -----
    '----Address that can be written to EEPROM survive motor reset--------
    Private Const constPresentPosition As Integer = 36   'Note value must be read, no write allowed
    Private Const constGoalPosition As Integer = 30    'Note value may only be written and not read
    Private Const constCWComplianceMargin As Integer = 26
    Private Const constCCWComplianceMargin As Integer = 27
    Private Const constCWComplianceSlope As Integer = 28
    Private Const constCCWComplianceSlope As Integer = 29
    Private Const constMovingSpeed As Integer = 32
    Private Const constAlarmShutDown As Integer = 18
    Public Const constTorqueLimit As Integer = 34
    Private Const constTorqueMax As Integer = 14
    Private Const constAlarm As Integer = 17
    Private Const constLoad As Integer = 40
    Private Const constTemperature As Integer = 43
    Private Const constHiTemperature As Integer = 11
    Private Const constMoving As Integer = 46
    Private Const constPunch As Integer = 48
    Private Const constReturnDelayTime As Integer = 5
    '----------------------------------------------------------------
    '  Memory Space for RAM (Read and Write)
    Public Const constTorqueEnable As Integer = 24
    '
    'Joint Segment Numbers Defined
    Private Const constShoulderSegment As Byte = 2
    Private Const constElbowSegment As Byte = 3
    Private Const constWristRotateSegment As Byte = 4
    Private Const constWristSegment As Byte = 5
    Private Const constGripperSegment As Byte = 6
    '
    'Dynamixel Servo Assignments for each segment
    Private Const constBaseServo As Byte = 1
    Private Const constShoulderRServo As Byte = 2
    Private Const constShoulderServo As Byte = 3
    Private Const constElbowServo As Byte = 4
    Private Const constElbowRServo As Byte = 5
    Private Const constWristRotateServo As Byte = 6
    Private Const constGripperServo As Byte = 7
    '
    Public Shared boolEnableArm As Boolean = True
    Public Shared intArmComPort As Integer = 999
    '---------------------------------------------------------------------------
    Public Shared boolArmClose As Boolean = False
    Public Shared boolCloseGripperAPI As Boolean = False
    Public Shared boolOpenGripperAPI As Boolean = False
    Public Shared boolHomeArmAPI As Boolean = False
    Public Shared boolLookUpAPI As Boolean = False
    Public Shared boolArmOut As Boolean = False
    Public Shared boolArmIn As Boolean = False
    Public Shared boolArmDown As Boolean = False
    Public Shared boolArmUp As Boolean = False
    Public Shared boolLookDownAPI As Boolean = False
    Public Shared boolMoveToNewAnglesAPI As Boolean = False
    Public Shared boolPickUpAPI As Boolean = False
    Public Shared boolGetAPI As Boolean = False
    Public Shared boolGet2API As Boolean = False
    Public Shared intXAPI As Integer = 999
    '
    Public Shared intArmSegmentSelect As Integer = 2
    ''' <summary>
    ''' Handles at most one queued request per call, picked in this ElseIf order, so shutdown and
    ''' close always win over any other pending flag. Each flag is cleared before its work starts,
    ''' so a request runs once even if this is called again while it is still running.
    ''' </summary>
    Public Sub subArmApiControl()
        Try

            If boolShutDown Or boolArmClose Then
                ' close forms and abort threads
                subArmExit()
            ElseIf boolCloseGripperAPI Then
                boolCloseGripperAPI = False
                ' boolStop is reset for every request so that an earlier stop does not cancel the
                ' new command as soon as it starts.
                boolStop = False
                ' The gripper, home, get and pick-up commands run on their own threads so this
                ' call returns at once. An exception inside those threads is not caught by the
                ' Catch below, because it is raised on another thread.
                Dim thrdCloseGripper As New System.Threading.Thread(AddressOf ftnCloseGripper)
                thrdCloseGripper.Start()
            ElseIf boolOpenGripperAPI Then
                boolOpenGripperAPI = False
                boolStop = False
                Dim thrdOpenGripper As New System.Threading.Thread(AddressOf subOpenGripper)
                thrdOpenGripper.Start()
            ElseIf boolHomeArmAPI Then
                boolHomeArmAPI = False
                boolStop = False
                Dim thrdClearGripper As New System.Threading.Thread(AddressOf subHome)
                ' False is passed to subHome as its thread parameter.
                thrdClearGripper.Start(False)
            ElseIf boolGetAPI Then
                boolGetAPI = False
                boolStop = False
                Dim thrdGet As New System.Threading.Thread(AddressOf subDeliverFromFridge)
                ' intXAPI is shared and can be overwritten later, but Start passes the value it
                ' holds at this moment.
                thrdGet.Start(intXAPI)
            ElseIf boolGet2API Then
                boolGet2API = False
                boolStop = False
                Dim thrdGet2 As New System.Threading.Thread(AddressOf ftnDeliverObject)
                thrdGet2.Start(intXAPI)
            ElseIf boolPickUpAPI Then
                boolPickUpAPI = False
                boolStop = False
                Dim thrdGet2 As New System.Threading.Thread(AddressOf ftnDriveToAndGetObject)
                thrdGet2.Start(intXAPI)
            ElseIf boolMoveToNewAnglesAPI Then
                boolMoveToNewAnglesAPI = False
                boolStop = False
                ' Unlike the commands above, this move runs on the calling thread, so this call
                ' does not return until subMoveArmToNewAngles does.
                subMoveArmToNewAngles(taaNewArmAngles, 9)
            ElseIf boolLookUpAPI Then
                boolLookUpAPI = False
                boolStop = False
                Dim taaLocalArmAngles As typeArmAngles = ftnGetArmAngles(True)
                ' Shoulder goes up 10 from the shared current angles and is passed through
                ' ftnJointAngleVerify. The elbow is raised 20 so the gripper tilts further than
                ' the shoulder moves.
                taaLocalArmAngles.sngShoulder = ftnJointAngleVerify(taaArmAngles.sngShoulder + 10)
                Dim sngElbowAngle As Single = ftnJointAngleVerify(taaArmAngles.sngElbow + 20 - taaLocalArmAngles.sngShoulder)
                taaLocalArmAngles.sngElbow = sngElbowAngle + taaLocalArmAngles.sngShoulder
                subMoveArmToNewAngles(taaLocalArmAngles, 1)
            ElseIf boolLookDownAPI Then
                boolLookDownAPI = False
                boolStop = False
                Dim taaLocalArmAngles As typeArmAngles = ftnGetArmAngles(True)
                taaLocalArmAngles.sngShoulder = ftnJointAngleVerify(taaArmAngles.sngShoulder - 10)
                ' The check is applied to the elbow relative to the shoulder, and then the
                ' shoulder is added back so the stored elbow is absolute. Example: shoulder 30
                ' becomes 20, elbow 50 gives 50 - 20 - 10 = 20, and the new elbow is 20 + 20 = 40
                ' when the check leaves 20 unchanged.
                Dim sngElbowAngle As Single = ftnJointAngleVerify(taaLocalArmAngles.sngElbow - taaLocalArmAngles.sngShoulder - 10)
                taaLocalArmAngles.sngElbow = sngElbowAngle + taaLocalArmAngles.sngShoulder
                subMoveArmToNewAngles(taaLocalArmAngles, 1)
            ElseIf boolArmOut Then
                boolArmOut = False
                boolStop = False
                ' The extra parentheses make Visual Basic pass taaArmAngles by value, so a ByRef
                ' parameter cannot change the shared angles. The gripper end is shifted by intXAPI
                ' along Y, new angles are solved, and the move itself happens on a later call
                ' through boolMoveToNewAnglesAPI.
                Dim jcLocalJointCoordinates As typeJointCoordinate = ftnForwardKinematicsCoordinates((taaArmAngles))
                jcLocalJointCoordinates.tpcGripperEnd.Y += intXAPI
                taaNewArmAngles = ftnAnglesToPlaceGripperAtPoint(jcLocalJointCoordinates.tpcGripperEnd, True)
                boolMoveToNewAnglesAPI = True
            ElseIf boolArmIn Then
                boolArmIn = False
                boolStop = False
                ' Same as arm out, but intXAPI is subtracted from Y.
                Dim jcLocalJointCoordinates As typeJointCoordinate = ftnForwardKinematicsCoordinates((taaArmAngles))
                jcLocalJointCoordinates.tpcGripperEnd.Y -= intXAPI
                taaNewArmAngles = ftnAnglesToPlaceGripperAtPoint(jcLocalJointCoordinates.tpcGripperEnd, True)
                boolMoveToNewAnglesAPI = True
            ElseIf boolArmDown Then
                boolArmDown = False
                boolStop = False
                ' Z is the vertical axis here: intXAPI is taken off the gripper end height, and
                ' the move runs on a later call.
                Dim jcLocalJointCoordinates As typeJointCoordinate = ftnForwardKinematicsCoordinates((taaArmAngles))
                jcLocalJointCoordinates.tpcGripperEnd.Z -= intXAPI
                taaNewArmAngles = ftnAnglesToPlaceGripperAtPoint(jcLocalJointCoordinates.tpcGripperEnd, True)
                boolMoveToNewAnglesAPI = True
            ElseIf boolArmUp Then
                boolArmUp = False
                boolStop = False
                ' Raises the gripper end by intXAPI in Z. As with the other relative moves, only
                ' the target is set here.
                Dim jcLocalJointCoordinates As typeJointCoordinate = ftnForwardKinematicsCoordinates((taaArmAngles))
                jcLocalJointCoordinates.tpcGripperEnd.Z += intXAPI
                taaNewArmAngles = ftnAnglesToPlaceGripperAtPoint(jcLocalJointCoordinates.tpcGripperEnd, True)
                boolMoveToNewAnglesAPI = True
            ElseIf frmTorreRioTop.boolArmTest Then
                frmTorreRioTop.boolArmTest = False
                Beep()
                ftnStartRcc()
                boolDebugArm = True
                boolStop = False
                Dim tpcObject As typePointCoordinate
                tpcObject.Y = 565
                tpcObject.Z = 280
                ' The log path is relative, so it resolves against the current working directory.
                ' AllDialogs can show a dialog during the delete.
                If Dir("TorreRio_Log.txt") <> "" Then
                    My.Computer.FileSystem.DeleteFile("TorreRio_Log.txt", FileIO.UIOption.AllDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
                End If
                Beep()
                ' The pauses before and after the locate step keep the debug logging on for the
                ' whole call.
                subWait_ms(3000)
                ftnVisuallyLocateObjectCoordinate(tbpBotPose, tpcObject, 9, True, False)
                subWait_ms(3000)
                boolDebugArm = False
                Process.Start("notepad", "TorreRio_Log.txt")
            ElseIf frmTorreRioTop.boolArmTest2 Then
                frmTorreRioTop.boolArmTest2 = False
                Beep()
                boolDebugArm = True
                boolStop = False
                ' Second test routine: it moves shoulder and elbow to 0 with the gripper open and
                ' logs the move.
                If Dir("TorreRio_Log.txt") <> "" Then
                    My.Computer.FileSystem.DeleteFile("TorreRio_Log.txt", FileIO.UIOption.AllDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
                End If
                Dim taaLocalArmAngles As New typeArmAngles
                taaLocalArmAngles.sngShoulder = 0
                taaLocalArmAngles.sngElbow = 0
                taaLocalArmAngles.sngGripperOpening = sngGripperOpenAngle
                subMoveArmToNewAngles(taaLocalArmAngles, 9)
                boolDebugArm = False
                Beep()
                Process.Start("notepad", "TorreRio_Log.txt")
            End If
        Catch ex As Exception
            ' Every exception on this path is logged and swallowed, so a failed request never
            ' reaches the caller. Its flag has already been cleared, so the request is not
            ' retried.
            frmDebug.subWriteLogs(" EXCEPTION in subArmApiControl :  " + ex.ToString())
        End Try
    End Sub
    '
End Class
End Namespace
