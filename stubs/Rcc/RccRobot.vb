' Stand-in for the ER1 Robot Control Center ("er1"): the robot behind it. No motors here: the robot
' keeps an odometry pose (x, y in cm, heading in degrees, counter-clockwise positive, starting at
' 0 0 0) and a move runs on it over the time its distance and angle take at the set velocities.
' When that time is up the pose is the move's end and "move done" is queued for the connection
' that sent the move; "stop" or a new move ends it where it got to. Battery, bumpers and analog
' inputs read what the settings give. Everything here is called under objRobotLock.

Namespace Rcc
    Public Module modRccRobot

        Public ReadOnly objRobotLock As New Object
        Public dblLinearVelocity As Double    ' cm/s, "set linear velocity <n>"
        Public dblAngularVelocity As Double   ' degrees/s, "set angular velocity <n>"
        Public dblBatteryVolts As Double
        Public intDigital As Integer          ' bumpers in the low three bits, a cleared bit = pressed
        Public intAnalog(15) As Integer       ' inputs 0..15; 15 is the battery

        ' Pose when the current move started (the pose itself when still).
        Private dblX, dblY, dblHeading As Double
        ' Current move in the robot's frame at its start: forward and left in cm, turn in degrees.
        Private dblMoveFwd, dblMoveLeft, dblMoveTurn, dblMoveSeconds As Double
        Private datMoveStart As Date
        Private conMoveOwner As classRccConnection
        Public boolMoving As Boolean

        ''' <summary>Pose now: the part of the move done so far, as a fraction of its time.</summary>
        Private Sub subPoseNow(ByRef dblNowX As Double, ByRef dblNowY As Double, ByRef dblNowHeading As Double)
            Dim dblDone As Double = 0
            If boolMoving Then
                dblDone = 1
                If dblMoveSeconds > 0 Then dblDone = Math.Min(1, (Now - datMoveStart).TotalSeconds / dblMoveSeconds)
            End If
            Dim dblRad As Double = dblHeading * Math.PI / 180
            dblNowX = dblX + dblDone * (dblMoveFwd * Math.Cos(dblRad) - dblMoveLeft * Math.Sin(dblRad))
            dblNowY = dblY + dblDone * (dblMoveFwd * Math.Sin(dblRad) + dblMoveLeft * Math.Cos(dblRad))
            dblNowHeading = ((dblHeading + dblDone * dblMoveTurn) Mod 360 + 360) Mod 360
        End Sub

        ''' <summary>Ends the move where it got to (all of it once its time is up).</summary>
        Public Sub subStop()
            subPoseNow(dblX, dblY, dblHeading)
            boolMoving = False
        End Sub

        ''' <summary>Finishes a move whose time is up and queues its "move done".</summary>
        Public Sub subUpdateMove()
            If boolMoving AndAlso (Now - datMoveStart).TotalSeconds >= dblMoveSeconds Then
                subStop()
                conMoveOwner.subQueueEvent("move done")
            End If
        End Sub

        ''' <summary>
        ''' "move &lt;n&gt; i|inches|cm|degrees" or "move X &lt;x&gt; Y &lt;y&gt; i|cm" (X ahead, Y to the left;
        ''' the robot ends at that point facing along the line to it, as the client plans it).
        ''' </summary>
        Public Function ftnMove(ByVal strWords() As String, ByVal conOwner As classRccConnection) As String
            Dim dblFwd As Double = 0, dblLeft As Double = 0, dblTurn As Double = 0
            Dim strUnit As String
            If strWords.Length >= 6 AndAlso strWords(1).ToUpperInvariant = "X" AndAlso strWords(3).ToUpperInvariant = "Y" Then
                strUnit = strWords(5).ToLowerInvariant
                dblFwd = Val(strWords(2))
                dblLeft = Val(strWords(4))
                dblTurn = If(dblFwd = 0, 90, Math.Atan(dblLeft / dblFwd) * 180 / Math.PI)
                If strUnit = "degrees" Then Return "Error: move X Y takes i or cm"
            ElseIf strWords.Length >= 3 Then
                strUnit = strWords(2).ToLowerInvariant
                dblFwd = Val(strWords(1))
                If strUnit = "degrees" Then dblTurn = dblFwd : dblFwd = 0
            Else
                Return "Error: move <distance> <units>"
            End If
            Select Case strUnit
                Case "i", "inches" : dblFwd *= 2.54 : dblLeft *= 2.54
                Case "cm", "degrees"
                Case Else : Return "Error: unknown units " & strUnit
            End Select
            If dblLinearVelocity <= 0 Or dblAngularVelocity <= 0 Then Return "Error: velocity is not above 0"

            subStop()
            dblMoveFwd = dblFwd : dblMoveLeft = dblLeft : dblMoveTurn = dblTurn
            dblMoveSeconds = Math.Max(Math.Sqrt(dblFwd * dblFwd + dblLeft * dblLeft) / dblLinearVelocity, Math.Abs(dblTurn) / dblAngularVelocity)
            datMoveStart = Now
            conMoveOwner = conOwner
            boolMoving = True
            Console.WriteLine("er1: move {0:0.#} cm ahead, {1:0.#} cm left, {2:0.#} degrees in {3:0.##} s", dblFwd, dblLeft, dblTurn, dblMoveSeconds)
            Return "OK"
        End Function

        ''' <summary>"OK &lt;x cm&gt; &lt;y cm&gt; &lt;heading degrees&gt;".</summary>
        Public Function ftnPosition() As String
            Dim dblNowX, dblNowY, dblNowHeading As Double
            subPoseNow(dblNowX, dblNowY, dblNowHeading)
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "OK {0:0.##} {1:0.##} {2:0.##}", dblNowX, dblNowY, dblNowHeading)
        End Function

        ''' <summary>
        ''' "input analog &lt;n&gt;" answers input n; "input analog" answers inputs 1..15 in order;
        ''' "input digital" answers the digital port in hex. Input 15 is the battery: a 16-bit
        ''' reading of 16.4 V full scale (49152 = 12.3 V).
        ''' </summary>
        Public Function ftnInput(ByVal strWords() As String) As String
            If strWords.Length >= 2 AndAlso strWords(1).ToLowerInvariant = "digital" Then Return "OK " & intDigital.ToString("x2")
            If strWords.Length < 2 OrElse strWords(1).ToLowerInvariant <> "analog" Then Return "Error: input analog|digital"
            intAnalog(15) = CInt(Math.Min(65535, Math.Max(0, dblBatteryVolts / 16.4 * 65536)))
            If strWords.Length = 2 Then
                Dim strReply As String = "OK"
                For intInput As Integer = 1 To 15
                    strReply &= " " & intAnalog(intInput)
                Next
                Return strReply
            End If
            Dim intPort As Integer = CInt(Val(strWords(2)))
            If intPort < 0 Or intPort > 15 Then Return "Error: no analog input " & strWords(2)
            Return "OK " & intAnalog(intPort)
        End Function

    End Module
End Namespace
