' Stand-in for the Dynamixel servo bus library (Robotis dynamixel.dll, called as
' UnSafeNativeMethods.dxl_*): only the calls TorreRio makes. No serial port: the bus holds the
' servos listed in DxlServoIds, each with its own control table (AX-12 layout, positions 0..1023
' over 300 degrees). Tables live as long as the program, as a servo keeps its state across a
' re-opened port.
'  - A write to the goal position (30) moves the present position (36) there at once, so Moving (46)
'    reads 0. A goal outside the CW/CCW angle limits (6, 8) is refused with the angle error bit.
'  - A servo whose goal is not reached pushes: Present Load (40) reads the torque limit (34), with
'    bit 10 set when it pushes towards lower positions.
'  - Gripper: DxlGripperServoId closes towards higher positions. When DxlGripperObjectPosition is 0
'    or more, an object sits there: a gripper at or below it, sent past it, stops at it and reports
'    load; -1 means nothing in the gripper, and closing goes all the way to the goal. Set it after
'    the arm has loaded (at load the arm closes on nothing to find its closed angle).
'  - Broadcast id 254 writes to every servo. dxl_get_result gives 1 (reply came), 6 (no servo with
'    that id) or 2 (bus not open); dxl_get_rxpacket_error tells the last reply's error bits.

Public Module UnSafeNativeMethods

    Private Const intBroadcastId As Integer = 254
    Private Const intAddrCWLimit As Integer = 6
    Private Const intAddrCCWLimit As Integer = 8
    Private Const intAddrGoal As Integer = 30
    Private Const intAddrTorqueLimit As Integer = 34
    Private Const intAddrPresent As Integer = 36
    Private Const intAddrLoad As Integer = 40
    Private Const intAddrMoving As Integer = 46
    Private Const intRxSuccess As Integer = 1
    Private Const intTxFail As Integer = 2
    Private Const intRxTimeout As Integer = 6
    Private Const intErrAngle As Integer = 2
    Private Const intErrRange As Integer = 8

    ''' <summary>Ids of the servos on the bus (set before dxl_initialize).</summary>
    Public Property DxlServoIds As Integer() = {1, 2, 3, 4, 5, 6, 7}
    Public Property DxlGripperServoId As Integer = 7
    ''' <summary>Position where the closing gripper meets an object; -1 = nothing held.</summary>
    Public Property DxlGripperObjectPosition As Integer = -1

    Private ReadOnly objBusLock As New Object
    Private ReadOnly dicServos As New Dictionary(Of Integer, Byte())
    Private boolOpen As Boolean
    Private intResult As Integer = intTxFail
    Private intRxError As Integer

    Public Function dxl_initialize(devIndex As Integer, baudnum As Integer) As Integer
        SyncLock objBusLock
            For Each intId As Integer In DxlServoIds
                If Not dicServos.ContainsKey(intId) Then dicServos(intId) = ftnNewControlTable(intId)
            Next
            boolOpen = DxlServoIds.Length > 0
            Return If(boolOpen, 1, 0)
        End SyncLock
    End Function

    Public Sub dxl_terminate()
        SyncLock objBusLock
            boolOpen = False
        End SyncLock
    End Sub

    Public Function dxl_get_result() As Integer
        Return intResult
    End Function

    Public Function dxl_get_rxpacket_error(errbit As Integer) As Integer
        Return If((intRxError And errbit) <> 0, 1, 0)
    End Function

    Public Sub dxl_ping(id As Integer)
        SyncLock objBusLock
            ftnServo(id)
        End SyncLock
    End Sub

    Public Function dxl_read_byte(id As Integer, address As Integer) As Integer
        SyncLock objBusLock
            Dim bytTable() As Byte = ftnServo(id)
            If bytTable Is Nothing Then Return 0
            Return If(address = intAddrLoad, ftnLoad(bytTable) And 255, bytTable(address))
        End SyncLock
    End Function

    Public Function dxl_read_word(id As Integer, address As Integer) As Integer
        SyncLock objBusLock
            Dim bytTable() As Byte = ftnServo(id)
            If bytTable Is Nothing Then Return 0
            Return If(address = intAddrLoad, ftnLoad(bytTable), ftnWord(bytTable, address))
        End SyncLock
    End Function

    Public Sub dxl_write_byte(id As Integer, address As Integer, value As Integer)
        subWrite(id, address, New Byte() {CByte(value And 255)})
    End Sub

    Public Sub dxl_write_word(id As Integer, address As Integer, value As Integer)
        subWrite(id, address, New Byte() {CByte(value And 255), CByte((value >> 8) And 255)})
    End Sub

    ' The servo's table when it answers, setting the result and error of this exchange.
    Private Function ftnServo(intId As Integer) As Byte()
        intRxError = 0
        If Not boolOpen Then
            intResult = intTxFail
            Return Nothing
        End If
        Dim bytTable() As Byte = Nothing
        intResult = If(dicServos.TryGetValue(intId, bytTable), intRxSuccess, intRxTimeout)
        Return bytTable
    End Function

    Private Sub subWrite(intId As Integer, intAddress As Integer, bytValue() As Byte)
        SyncLock objBusLock
            If intId = intBroadcastId AndAlso boolOpen Then
                intRxError = 0
                intResult = intRxSuccess
                For Each bytTable As Byte() In dicServos.Values
                    subWriteTable(bytTable, intAddress, bytValue)
                Next
            Else
                Dim bytTable() As Byte = ftnServo(intId)
                If bytTable IsNot Nothing Then subWriteTable(bytTable, intAddress, bytValue)
            End If
        End SyncLock
    End Sub

    Private Sub subWriteTable(bytTable() As Byte, intAddress As Integer, bytValue() As Byte)
        If intAddress < 0 OrElse intAddress + bytValue.Length > bytTable.Length Then
            intRxError = intRxError Or intErrRange
            Exit Sub
        End If
        Dim intOldGoal As Integer = ftnWord(bytTable, intAddrGoal)
        Array.Copy(bytValue, 0, bytTable, intAddress, bytValue.Length)
        If intAddress > intAddrGoal + 1 OrElse intAddress + bytValue.Length <= intAddrGoal Then Exit Sub

        Dim intGoal As Integer = ftnWord(bytTable, intAddrGoal)
        If intGoal < ftnWord(bytTable, intAddrCWLimit) OrElse intGoal > ftnWord(bytTable, intAddrCCWLimit) Then
            intRxError = intRxError Or intErrAngle      'refused: the servo keeps its old goal
            subPutWord(bytTable, intAddrGoal, intOldGoal)
            Exit Sub
        End If
        Dim intPresent As Integer = ftnWord(bytTable, intAddrPresent)
        Dim intNewPosition As Integer = intGoal
        If bytTable(3) = DxlGripperServoId AndAlso DxlGripperObjectPosition >= 0 _
            AndAlso intPresent <= DxlGripperObjectPosition AndAlso intGoal > DxlGripperObjectPosition Then
            intNewPosition = DxlGripperObjectPosition   'the fingers stop at the object's edge
        End If
        subPutWord(bytTable, intAddrPresent, intNewPosition)
        bytTable(intAddrMoving) = 0
    End Sub

    Private Function ftnLoad(bytTable() As Byte) As Integer
        Dim intGoal As Integer = ftnWord(bytTable, intAddrGoal)
        Dim intPresent As Integer = ftnWord(bytTable, intAddrPresent)
        If intGoal = intPresent Then Return 0
        Dim intLoad As Integer = Math.Min(ftnWord(bytTable, intAddrTorqueLimit), 1023)
        Return If(intGoal > intPresent, intLoad, intLoad + 1024)
    End Function

    Private Function ftnWord(bytTable() As Byte, intAddress As Integer) As Integer
        Return bytTable(intAddress) + 256 * CInt(bytTable(intAddress + 1))
    End Function

    Private Sub subPutWord(bytTable() As Byte, intAddress As Integer, intValue As Integer)
        bytTable(intAddress) = CByte(intValue And 255)
        bytTable(intAddress + 1) = CByte((intValue >> 8) And 255)
    End Sub

    ' A servo as it comes from the factory (AX-12), centred.
    Private Function ftnNewControlTable(intId As Integer) As Byte()
        Dim bytTable(49) As Byte
        For Each intEntry As Integer() In New Integer()() {
                New Integer() {0, 12}, New Integer() {intAddrCCWLimit, 1023}, New Integer() {14, 1023},
                New Integer() {intAddrGoal, 512}, New Integer() {intAddrTorqueLimit, 1023},
                New Integer() {intAddrPresent, 512}, New Integer() {48, 32}}
            subPutWord(bytTable, intEntry(0), intEntry(1))
        Next
        For Each intEntry As Integer() In New Integer()() {
                New Integer() {3, intId}, New Integer() {4, 1}, New Integer() {5, 250}, New Integer() {11, 70},
                New Integer() {12, 60}, New Integer() {13, 140}, New Integer() {16, 2}, New Integer() {17, 36},
                New Integer() {18, 36}, New Integer() {26, 1}, New Integer() {27, 1}, New Integer() {28, 32},
                New Integer() {29, 32}, New Integer() {42, 120}, New Integer() {43, 40}}
            bytTable(intEntry(0)) = CByte(intEntry(1))
        Next
        Return bytTable
    End Function

End Module
