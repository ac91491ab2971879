' Stand-in for the ER1 Robot Control Center ("er1"), the host program that TorreRio starts
' (ftnStartRcc) and whose robot it drives over a TCP text protocol. It listens on 127.0.0.1 only,
' on the ports in the Ports setting (9000 for the ER1 and RCC clients, 9200 for the local RCC
' client), and serves each connection as the clients in modIF_ER1_AClient, modRccClient and
' modLocalRCCClient speak:
'  - commands are lines (CRLF); every reply line ends with CRLF.
'  - "Login <password>" answers "OK"; a wrong password, and any command before login, is
'    answered with a prompt holding "Login" and "login" (what the clients look for).
'  - "events" answers the queued event lines ("move done", "play done") and then "OK"; "clear"
'    empties the queue.
'  - "sense objects on": every ObjectInterval ms the "object ..." lines of ObjectsFile (read anew
'    each time, so what it holds is what the camera sees now) are sent unasked, since the clients
'    read recognitions without asking for them; "sense objects off" ends that.
'  - move, stop, position, moving, input: the robot in modRccRobot; set linear|angular velocity
'    sets its velocities; other set, sense, ir, speak commands answer "OK"; "play ..." answers
'    "OK" and queues "play done".
' Settings (command line Name=value, else er1.exe.config appSettings, else the default):
' Password (Password), Ports (9000,9200), LinearVelocity (20 cm/s), AngularVelocity (30 deg/s),
' Battery (12.6 V), Digital (hex, ff: no bumper pressed), Analog (readings of inputs 1..14,
' default all 0), ObjectsFile (none), ObjectInterval (1000 ms).

Namespace Rcc
    Public Module modRccServer

        Public strPassword As String
        Public strObjectsFile As String
        Public intObjectInterval As Integer
        Private strArgs() As String

        Public Const strLoginPrompt As String = "Login required: login <password>"

        Public Function ftnSetting(ByVal strName As String, ByVal strDefault As String) As String
            For Each strArg As String In strArgs
                Dim strPair As String = strArg.TrimStart("-"c, "/"c)
                If strPair.StartsWith(strName & "=", StringComparison.OrdinalIgnoreCase) Then Return strPair.Substring(strName.Length + 1)
            Next
            Dim strValue As String = Global.System.Configuration.ConfigurationManager.AppSettings(strName)
            Return If(String.IsNullOrEmpty(strValue), strDefault, strValue)
        End Function

        Public Sub Main(ByVal strArguments() As String)
            strArgs = strArguments
            Try
                strPassword = ftnSetting("Password", "Password")
                strObjectsFile = ftnSetting("ObjectsFile", "")
                intObjectInterval = CInt(Val(ftnSetting("ObjectInterval", "1000")))
                dblLinearVelocity = Val(ftnSetting("LinearVelocity", "20"))
                dblAngularVelocity = Val(ftnSetting("AngularVelocity", "30"))
                dblBatteryVolts = Val(ftnSetting("Battery", "12.6"))
                intDigital = Convert.ToInt32(ftnSetting("Digital", "ff"), 16)
                Dim intInput As Integer = 1
                For Each strReading As String In ftnSetting("Analog", "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    If intInput < 15 Then intAnalog(intInput) = CInt(Val(strReading))
                    intInput += 1
                Next

                For Each strPort As String In ftnSetting("Ports", "9000,9200").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim tclListener As New TcpListener(IPAddress.Loopback, CInt(strPort))
                    tclListener.Start()
                    Console.WriteLine("er1: listening on 127.0.0.1:" & strPort)
                    Dim thrAccept As New Thread(Sub() subAccept(tclListener))
                    thrAccept.IsBackground = True
                    thrAccept.Start()
                Next
                Thread.Sleep(Timeout.Infinite)
            Catch ex As Exception
                Console.WriteLine("er1: " & ex.Message)
                Environment.Exit(1)
            End Try
        End Sub

        Private Sub subAccept(ByVal tclListener As TcpListener)
            Do
                Dim conConnection As New classRccConnection(tclListener.AcceptSocket())
                Dim thrConnection As New Thread(AddressOf conConnection.subRun)
                thrConnection.IsBackground = True
                thrConnection.Start()
            Loop
        End Sub

    End Module

    ''' <summary>One client connection: its login, its event queue, its object recognitions.</summary>
    Public Class classRccConnection
        Private ReadOnly sckClient As Socket
        Private boolLoggedIn As Boolean = False
        Private boolObjectsOn As Boolean = False
        Private datNextObjects As Date
        Private ReadOnly qEvents As New Queue(Of String)    ' under objRobotLock

        Public Sub New(ByVal sckAccepted As Socket)
            sckClient = sckAccepted
        End Sub

        Public Sub subQueueEvent(ByVal strEvent As String)
            qEvents.Enqueue(strEvent)
        End Sub

        Public Sub subRun()
            Dim strPort As String = CType(sckClient.LocalEndPoint, IPEndPoint).Port.ToString
            Console.WriteLine("er1: connection on port " & strPort)
            Dim byteBuffer(4095) As Byte
            Dim strPending As String = ""
            Try
                Do
                    If sckClient.Poll(100000, SelectMode.SelectRead) Then
                        Dim intRead As Integer = sckClient.Receive(byteBuffer)
                        If intRead = 0 Then Exit Do
                        strPending &= Text.Encoding.ASCII.GetString(byteBuffer, 0, intRead)
                        Dim intEnd As Integer = strPending.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
                        Do While intEnd >= 0
                            Dim strLine As String = strPending.Substring(0, intEnd).Trim
                            strPending = strPending.Substring(intEnd + 1)
                            If strLine <> "" Then subSend(ftnAnswer(strLine))
                            intEnd = strPending.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
                        Loop
                    End If
                    SyncLock objRobotLock
                        subUpdateMove()
                    End SyncLock
                    If boolObjectsOn And strObjectsFile <> "" And Now >= datNextObjects Then
                        datNextObjects = Now.AddMilliseconds(intObjectInterval)
                        If IO.File.Exists(strObjectsFile) Then
                            Dim strObjects As String = ""
                            For Each strLine As String In IO.File.ReadAllLines(strObjectsFile)
                                If strLine.Trim.StartsWith("object ") Then strObjects &= strLine.Trim & vbCrLf
                            Next
                            If strObjects <> "" Then subSend(strObjects)
                        End If
                    End If
                Loop
            Catch ex As Exception
                Console.WriteLine("er1: connection on port " & strPort & ": " & ex.Message)
            End Try
            sckClient.Close()
            Console.WriteLine("er1: connection on port " & strPort & " closed")
        End Sub

        Private Sub subSend(ByVal strText As String)
            If Not strText.EndsWith(vbCrLf) Then strText &= vbCrLf
            sckClient.Send(Text.Encoding.ASCII.GetBytes(strText))
        End Sub

        Private Function ftnAnswer(ByVal strLine As String) As String
            Dim strWords() As String = strLine.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim strVerb As String = strWords(0).ToLowerInvariant
            If strVerb = "login" Then
                boolLoggedIn = (strLine.Substring(strWords(0).Length).Trim = strPassword)
                Console.WriteLine("er1: login " & If(boolLoggedIn, "accepted", "refused"))
                Return If(boolLoggedIn, "OK", strLoginPrompt)
            End If
            If Not boolLoggedIn Then Return strLoginPrompt
            Dim strArg1 As String = If(strWords.Length > 1, strWords(1).ToLowerInvariant, "")

            SyncLock objRobotLock
                subUpdateMove()
                Select Case strVerb
                    Case "move"
                        Return ftnMove(strWords, Me)
                    Case "stop"
                        subStop()
                        Return "OK"
                    Case "position"
                        Return ftnPosition()
                    Case "moving"
                        Return "OK " & boolMoving.ToString
                    Case "input"
                        Return ftnInput(strWords)
                    Case "events"
                        Dim strReply As String = ""
                        Do While qEvents.Count > 0
                            strReply &= qEvents.Dequeue() & vbCrLf
                        Loop
                        Return strReply & "OK"
                    Case "clear"
                        qEvents.Clear()
                        Return "OK"
                    Case "play"
                        qEvents.Enqueue("play done")
                        Return "OK"
                    Case "set"
                        If strWords.Length >= 4 And strWords(2).ToLowerInvariant = "velocity" And Val(strWords(3)) > 0 Then
                            If strArg1 = "linear" Then dblLinearVelocity = Val(strWords(3))
                            If strArg1 = "angular" Then dblAngularVelocity = Val(strWords(3))
                        End If
                        Return "OK"
                    Case "sense"
                        If strArg1 = "objects" And strWords.Length > 2 Then
                            boolObjectsOn = (strWords(2).ToLowerInvariant = "on")
                            datNextObjects = Now
                        End If
                        Return "OK"
                    Case "ir", "speak"
                        Return "OK"
                    Case Else
                        Return "Error: unknown command " & strVerb
                End Select
            End SyncLock
        End Function

    End Class
End Namespace
