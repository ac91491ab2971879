''' <summary>
''' A remote caller of one of the program's API servers (modIF_Api1_Server, modIF_Api2_Server):
''' one command a line; each reply ends in " >".
''' </summary>
Friend Class ApiCaller
    Implements IDisposable
    ''' <summary>
    ''' Dispose compares this port with intRobot_Port + 100 to choose whose Connected flag to wait
    ''' on, so any other port is treated as the second server.
    ''' </summary>
    Private ReadOnly intPort As Integer
    ''' <summary>
    ''' Stays Nothing until ftnConnect succeeds, which is why the constructor asserts the connection
    ''' before it sets the timeout.
    ''' </summary>
    Private tcpCaller As Net.Sockets.TcpClient

    ''' <summary>
    ''' Retries ftnConnect through AppFixture.ftnWaitFor with a limit of 10 and fails the test if no
    ''' connection is made within it.
    ''' </summary>
    Public Sub New(ByVal intServerPort As Integer)
        intPort = intServerPort
        ' A server listens again shortly after its last caller has left.
        Assert.True(AppFixture.ftnWaitFor(AddressOf ftnConnect, 10), "no API server on port " & intPort)
        ' 120000 ms is two minutes: a command such as "set destination" answers only after the bot
        ' has moved. A read that outlasts this throws IOException instead of blocking the test
        ' forever.
        tcpCaller.ReceiveTimeout = 120000
    End Sub

    ''' <summary>
    ''' Only a SocketException (refused or unreachable) returns False so that ftnWaitFor tries
    ''' again; any other exception ends the test.
    ''' </summary>
    Private Function ftnConnect() As Boolean
        Try
            tcpCaller = New Net.Sockets.TcpClient("127.0.0.1", intPort)
            Return True
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one command as ASCII with CRLF, then reads until the gathered text ends in the " &gt;"
    ''' prompt, so a reply that arrives in several pieces is joined. For example, "login x" may come
    ''' back as "LOGIN ACCEPTED" &amp; vbCrLf &amp; "OK &gt;" in one read or two.
    ''' </summary>
    Public Function ftnSend(ByVal strCommand As String) As String
        Dim bytBuffer() As Byte = Text.Encoding.ASCII.GetBytes(strCommand & vbCrLf)
        tcpCaller.GetStream().Write(bytBuffer, 0, bytBuffer.Length)
        Dim strReply As String = ""
        ' Reuses the variable as a 1024-byte receive buffer; without Preserve the sent bytes are
        ' dropped.
        ReDim bytBuffer(1023)
        Do Until strReply.EndsWith(" >")
            Dim intRead As Integer = tcpCaller.GetStream().Read(bytBuffer, 0, bytBuffer.Length)
            ' A read of 0 bytes means the server closed the connection; the partial reply is
            ' returned with "<hung up>" so that a failing assertion shows it rather than the loop
            ' spinning.
            If intRead = 0 Then Return strReply & "<hung up>"
            strReply &= Text.Encoding.ASCII.GetString(bytBuffer, 0, intRead)
        Loop
        Return strReply
    End Function

    ''' <summary>
    ''' True when the server closes the connection within intSeconds.
    ''' </summary>
    Public Function ftnHungUp(ByVal intSeconds As Integer) As Boolean
        ' The shorter timeout is left in place afterwards. A read of 0 means closed; a timeout
        ' raises IOException and gives False, as does any byte the server still sends.
        tcpCaller.ReceiveTimeout = intSeconds * 1000
        Try
            Return tcpCaller.GetStream().Read(New Byte(0) {}, 0, 1) = 0
        Catch ex As IO.IOException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes first, then waits for the server's Connected flag to drop, so the next ApiCaller on
    ''' the same port is not refused.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        tcpCaller.Close()
        ' The next caller is served once the server has let this one go.
        AppFixture.ftnWaitFor(Function() Not If(intPort = intRobot_Port + 100, classAPI1Server.Connected, classAPI2Server.Connected), 10)
    End Sub
End Class

<Collection("App")>
Public Class ApiTests
    Const strOK As String = "OK >"
    ''' <summary>
    ''' The tests also get this reply for a known command with a bad argument, such as "set diameter
    ''' -4" or "set units feet".
    ''' </summary>
    Const strRefused As String = "ERROR  UNRECOGNIZED COMMAND >"
    ''' <summary>
    ''' ApiCaller.Dispose relies on this +100 offset to recognize the first server.
    ''' </summary>
    Private ReadOnly intApi1Port As Integer = intRobot_Port + 100
    Private ReadOnly intApi2Port As Integer = intRobot_Port + 400

    ''' <summary>
    ''' Connects and logs in with the current strApiPassword, asserting the accepted reply; the
    ''' caller owns the returned ApiCaller and must dispose it.
    ''' </summary>
    Private Shared Function ftnLoggedIn(ByVal intPort As Integer) As ApiCaller
        Dim apiCaller As New ApiCaller(intPort)
        Assert.Equal("LOGIN ACCEPTED" & vbCrLf & strOK, apiCaller.ftnSend("login " & strApiPassword))
        Return apiCaller
    End Function

    ''' <summary>
    ''' Builds the expected pose reply from tbpBotPose with default number formatting. With prefix
    ''' "POSE" and pose 50 80 2 3 45 5 it gives "POSE = 50 80 2 3 45 5" &amp; vbCrLf &amp; "OK
    ''' &gt;", the form the tests check.
    ''' </summary>
    Private Shared Function ftnPose(ByVal strPrefix As String) As String
        Return strPrefix & " = " & tbpBotPose.Location.X & " " & tbpBotPose.Location.Y & " " & tbpBotPose.LocationUncertainty.X & " " &
            tbpBotPose.LocationUncertainty.Y & " " & tbpBotPose.Orientation & " " & tbpBotPose.OrientationUncertainty & vbCrLf & strOK
    End Function

    <Fact>
    Public Sub EachCallerOfEitherServerLogsInWithTheApiPassword()
        ' strApiPassword is shared; Finally puts it back because the other tests log in with it.
        Dim strApiPasswordSaved As String = strApiPassword
        Try
            ' The API password is the one Configure > API password sets, not the RCC's.
            strApiPassword = "ApiOnly"
            For Each intPort As Integer In {intApi1Port, intApi2Port}
                ' The second caller comes after the first has left, and must log in again.
                For intCaller As Integer = 1 To 2
                    ' Each caller is disposed before the next, and Dispose waits until the server
                    ' has let it go.
                    Using apiCaller As New ApiCaller(intPort)
                        ' Before login every command, help included, gets only the login prompt.
                        Assert.Equal("PLEASE LOGIN >", apiCaller.ftnSend("get pose"))
                        Assert.Equal("PLEASE LOGIN >", apiCaller.ftnSend("help"))
                        ' strPassword, the other password, is refused by both servers.
                        Assert.Equal("ERROR: INCORRECT PASSWORD >", apiCaller.ftnSend("login " & strPassword))
                        Assert.Equal("LOGIN ACCEPTED" & vbCrLf & strOK, apiCaller.ftnSend("login ApiOnly"))
                        Assert.StartsWith("VALID COMMANDS :", apiCaller.ftnSend("help"))
                        Assert.Contains("    get path xxx xxx" & vbCrLf & "    get status", apiCaller.ftnSend("?"))
                        ' An empty command, once logged in, gets just the OK prompt.
                        Assert.Equal(strOK, apiCaller.ftnSend(""))
                        Assert.Equal(strRefused, apiCaller.ftnSend("fly away"))
                        ' A wrong password logs a caller out.
                        Assert.Equal("ERROR: INCORRECT PASSWORD >", apiCaller.ftnSend("login nope"))
                        Assert.Equal("PLEASE LOGIN >", apiCaller.ftnSend(""))
                    End Using
                Next
            Next
        Finally
            strApiPassword = strApiPasswordSaved
        End Try
    End Sub

    <Fact>
    Public Sub SetCommandsChangeWhatTheyName()
        ' Cast so the test can read the menu item that "set simulated" checks.
        Dim frmTop As frmTorreRioTop = CType(AppFixture.frmMain, frmTorreRioTop)
        ' Saved before any change; Finally restores some through the API and assigns the rest
        ' directly.
        Dim sngDiameter As Single = sngBotDiameter, sngLTime As Single = sngLocalizationTime, sngSize As Single = sngGridSize
        Dim sngOffset As Single = sngCameraOffset, sngMax As Single = sngMaxTravel, strUnitsSaved As String = strUnits
        Dim sngVelocity As Single = sngBotLinearVelocity, sngAngular As Single = sngBotAngularVelocity
        Using apiCaller As ApiCaller = ftnLoggedIn(intApi2Port)
            Try
                Assert.Equal(strOK, apiCaller.ftnSend("set diameter 21"))
                Assert.Equal(21, sngBotDiameter)
                ' The radius follows the diameter: 21 / 2 = 10.5.
                Assert.Equal(10.5, sngBotRadius)
                ' Only a value above 0 is taken.
                Assert.Equal(strRefused, apiCaller.ftnSend("set diameter -4"))
                Assert.Equal(21, sngBotDiameter)
                Assert.Equal(strOK, apiCaller.ftnSend("set ltime 7"))
                Assert.Equal(7, sngLocalizationTime)
                Assert.Equal(strOK, apiCaller.ftnSend("set size 2"))
                Assert.Equal(2, sngGridSize)
                Assert.Equal(strOK, apiCaller.ftnSend("set offset 3"))
                Assert.Equal(3, sngCameraOffset)
                Assert.Equal(strOK, apiCaller.ftnSend("set max 40"))
                Assert.Equal(40, sngMaxTravel)
                Assert.Equal(strOK, apiCaller.ftnSend("set units cm"))
                Assert.Equal("cm", strUnits)
                ' After "set units cm" one inch is 2.54 units, compared to 3 decimals.
                Assert.Equal(2.54!, sngOneInch, 3)
                Assert.Equal(strRefused, apiCaller.ftnSend("set units feet"))
                Assert.Equal(strOK, apiCaller.ftnSend("set velocity 12"))
                Assert.Equal(12, sngBotLinearVelocity)
                Assert.Equal(strOK, apiCaller.ftnSend("set angular velocity 25"))
                Assert.Equal(25, sngBotAngularVelocity)
                ' The command runs on the window's thread: the shown window's menu is checked.
                Assert.Equal(strOK, apiCaller.ftnSend("set simulated true"))
                Assert.True(boolSimulatedMovement)
                ' ftnOnUi reads the menu item on the window's thread, where the control lives.
                Assert.True(AppFixture.ftnOnUi(Function() frmTop.mnuSimulatedMovement.Checked))
                Assert.Equal(strOK, apiCaller.ftnSend("set simulated false"))
                Assert.False(AppFixture.ftnOnUi(Function() frmTop.mnuSimulatedMovement.Checked))
            Finally
                ' InvariantCulture keeps the decimal point a period, so a value like 10.5 is sent
                ' as "10.5" whatever the machine's culture.
                Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                ' Units, diameter and the velocities go back through the API, so the server
                ' recomputes what it derives from them, such as sngBotRadius and sngOneInch.
                apiCaller.ftnSend("set units " & strUnitsSaved)
                apiCaller.ftnSend("set diameter " & sngDiameter.ToString(ci))
                apiCaller.ftnSend("set velocity " & sngVelocity.ToString(ci))
                apiCaller.ftnSend("set angular velocity " & sngAngular.ToString(ci))
                apiCaller.ftnSend("set simulated false")
                ' These four are assigned directly, so subRecalculateVariables then runs on the
                ' window's thread to bring derived values in line.
                sngLocalizationTime = sngLTime
                sngGridSize = sngSize
                sngCameraOffset = sngOffset
                sngMaxTravel = sngMax
                AppFixture.subOnUi(AddressOf subRecalculateVariables)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PoseCommandsSetAndGetThePose()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Using apiCaller As ApiCaller = ftnLoggedIn(intApi1Port)
            Try
                ' The six fields are x, y, their uncertainties, orientation and its uncertainty,
                ' as the "get pose" reply below lists them.
                Assert.Equal(strOK, apiCaller.ftnSend("set pose 50 80 2 3 45 5"))
                Assert.Equal("POSE = 50 80 2 3 45 5" & vbCrLf & strOK, apiCaller.ftnSend("get pose"))
                ' An orientation is taken only when it is at least as certain as the pose's.
                Assert.Equal(strOK, apiCaller.ftnSend("set orientation 30 9"))
                Assert.Equal(45, tbpBotPose.Orientation)
                ' Uncertainty 4 is not above 5, so 30 and 4 replace 45 and 5.
                Assert.Equal(strOK, apiCaller.ftnSend("set orientation 30 4"))
                Assert.Equal("POSE = 50 80 2 3 30 4" & vbCrLf & strOK, apiCaller.ftnSend("get pose"))
                Assert.Equal(strRefused, apiCaller.ftnSend("set orientation -30 1"))
                ' A bearing is a compass heading: 90 - bearing.
                Assert.Equal(strOK, apiCaller.ftnSend("set bearing 30 1"))
                Assert.Equal("POSE = 50 80 2 3 60 1" & vbCrLf & strOK, apiCaller.ftnSend("get pose"))
                ' Fields left out keep their values.
                Assert.Equal(strOK, apiCaller.ftnSend("set pose 40 70"))
                Assert.Equal("POSE = 40 70 2 3 60 1" & vbCrLf & strOK, apiCaller.ftnSend("get pose"))
                ' The fraction 0.42 is stored as 42 percent.
                Assert.Equal(strOK, apiCaller.ftnSend("set laptop_battery 0.42"))
                Assert.Equal(42, sngLaptopBatteryPercent)
                Assert.Equal("stopped" & vbCrLf & strOK, apiCaller.ftnSend("get status"))
            Finally
                tbpBotPose = tbpSaved
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RangerCommandsSetAndGetRanges()
        ' Clone makes a separate array, so Finally can reassign trfRangeFinders to the saved one.
        Dim trfSaved() As typeRangeFinder = CType(trfRangeFinders.Clone(), typeRangeFinder())
        Dim intHighestSaved As Short = intHighestEnabledRangerNumber, boolEnabledSaved As Boolean = boolRangersAreEnabled
        Using apiCaller As ApiCaller = ftnLoggedIn(intApi2Port)
            Try
                ' A ranger above the highest one so far raises the highest.
                Dim intRanger As Short = CShort(intHighestEnabledRangerNumber + 1)
                ' Arguments are ranger number, 30, range 50 and maximum 100; the range values are
                ' checked after ftnCmToMapUnits, and 30 appears as the third field of the ranger's
                ' "get rangers" line.
                Assert.Equal(strOK, apiCaller.ftnSend("set ranger " & intRanger & " 30 50 100"))
                Assert.Equal(intRanger, intHighestEnabledRangerNumber)
                Assert.True(trfRangeFinders(intRanger).boolEnable)
                Assert.Equal(ftnCmToMapUnits(50), trfRangeFinders(intRanger).sngRange)
                Assert.Equal(ftnCmToMapUnits(100), trfRangeFinders(intRanger).sngMaxRange)
                ' Putting vbCrLf before the reply lets the ranger's line match at a line start
                ' even when it is the reply's first line.
                Assert.Contains(vbCrLf & intRanger & " " & ftnCmToMapUnits(50) & " 30 0 0" & vbCrLf & strOK, vbCrLf & apiCaller.ftnSend("get rangers"))
            Finally
                trfRangeFinders = trfSaved
                intHighestEnabledRangerNumber = intHighestSaved
                boolRangersAreEnabled = boolEnabledSaved
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DriveCommandsDriveDockLocalizeAndStop()
        Dim tbpSaved As typeBotPose = tbpBotPose, boolStopSaved As Boolean = boolStop
        Using apiCaller As ApiCaller = ftnLoggedIn(intApi1Port)
            Try
                ' Simulated movement is switched on before any driving command.
                Assert.Equal(strOK, apiCaller.ftnSend("set simulated true"))
                Assert.Equal(strOK, apiCaller.ftnSend("set pose 60 90 0 0 0 0"))
                ' The reply comes once the bot is there.
                Assert.Equal(strOK, apiCaller.ftnSend("set destination 60 70"))
                ' The bot counts as arrived within a third of its diameter of the converted
                ' destination.
                Assert.True(ftnDistanceBetweenLocations(tbpBotPose.Location, ftnConvertToTMC(60, 70)) <= sngBotDiameter / 3)
                ' A path from the pose, which stays where it is.
                Dim tbpBefore As typeBotPose = tbpBotPose
                ' The reply starts with "PATH = " and a line break and ends with the requested
                ' point as " 40  30", so the endpoint is checked without fixing the steps between.
                Dim strPath As String = apiCaller.ftnSend("get path 40 30")
                Assert.StartsWith("PATH = " & vbCrLf, strPath)
                Assert.EndsWith(" 40  30" & vbCrLf & strOK, strPath)
                Assert.Equal(tbpBefore, tbpBotPose)
                Assert.Equal(strOK, apiCaller.ftnSend("dock"))
                ' After "dock" the status reads "docked" and the location is exactly tmcDock.
                Assert.Equal("docked" & vbCrLf & strOK, apiCaller.ftnSend("get status"))
                Assert.Equal(tmcDock, tbpBotPose.Location)
                ' Only the set command drives to the destination.
                apiCaller.ftnSend("get destination")
                Assert.Equal(tmcDock, tbpBotPose.Location)
                Dim strLocalized As String = apiCaller.ftnSend("localize")
                ' The localize reply has the same layout as "get pose", with the prefix "Pose".
                Assert.Equal(ftnPose("Pose"), strLocalized)
                ' Each bumper name sets its own collision code: left 5, right 6, front 4, rear 3.
                For Each tupBumper In {("left", 5), ("right", 6), ("front", 4), ("rear", 3)}
                    Assert.Equal(strOK, apiCaller.ftnSend("bumper " & tupBumper.Item1))
                    Assert.Equal(CByte(tupBumper.Item2), byteCollisionCode_API)
                Next
                Assert.Equal(strOK, apiCaller.ftnSend("stop"))
                Assert.False(tmiMoveInfo.boolBotIsMoving)
            Finally
                byteCollisionCode_API = 7
                apiCaller.ftnSend("set simulated false")
                ' "dock" left boolDocked set; clearing it keeps later status checks from reading
                ' "docked".
                boolDocked = False
                ' The docking's last move type stays behind; a later stop would take it up.
                strTypeOfMove = ""
                boolStop = boolStopSaved
                tbpBotPose = tbpSaved
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FileCommandsLoadAndSaveSettingsAndMap()
        ' The exact bytes are kept so Finally can write the original file back, whatever the saves
        ' did.
        Dim bytSettings() As Byte = IO.File.ReadAllBytes("TorreRio_Settings.xml")
        Dim sngDiameter As Single = sngBotDiameter
        Using apiCaller As ApiCaller = ftnLoggedIn(intApi2Port)
            Try
                Assert.Equal(strOK, apiCaller.ftnSend("set diameter 23"))
                Assert.Equal(strOK, apiCaller.ftnSend("save settings"))
                Assert.Contains("<xml_sngBotDiameter>23</xml_sngBotDiameter>", IO.File.ReadAllText("TorreRio_Settings.xml"))
                ' A save that fails (a folder stands at the file's name) leaves the settings changed.
                IO.File.Move("TorreRio_Settings.xml", "ApiTestSettings.xml")
                IO.Directory.CreateDirectory("TorreRio_Settings.xml")
                Try
                    boolSettingsChanged = True
                    ' The reply is not checked; only boolSettingsChanged staying True is.
                    apiCaller.ftnSend("save settings")
                    Assert.True(boolSettingsChanged)
                Finally
                    IO.Directory.Delete("TorreRio_Settings.xml")
                    IO.File.Move("ApiTestSettings.xml", "TorreRio_Settings.xml")
                    boolSettingsChanged = False
                End Try
                Assert.Equal(strOK, apiCaller.ftnSend("set diameter 19"))
                ' Loading the saved file brings back 23 over the 19 just set.
                Assert.Equal(strOK, apiCaller.ftnSend("load settings TorreRio_Settings.xml"))
                Assert.Equal(23, sngBotDiameter)
                Assert.Equal(strRefused, apiCaller.ftnSend("load settings NoSuchSettings.xml"))

                ' A map with one more wall pixel in a free spot.
                Using bmpShipped As New Bitmap("TorreRio_Map.bmp"), bmpMapFile As New Bitmap(bmpShipped)
                    Assert.NotEqual(0, bmpMapFile.GetPixel(150, 40).G)
                    bmpMapFile.SetPixel(150, 40, Color.Black)
                    bmpMapFile.Save("ApiTestMap.bmp", Imaging.ImageFormat.Bmp)
                End Using
                Assert.Equal(strOK, apiCaller.ftnSend("load map ApiTestMap.bmp"))
                ' The new wall appears as an occupied cell of the best particle.
                Assert.True(boolOccupiedCell(intBestParticle, 150, 40))
                Assert.Equal("ApiTestMap.bmp", strMapFileName)
                ' With no file name the map stays as it is.
                Assert.Equal(strRefused, apiCaller.ftnSend("load map"))
                ' The width read on the window's thread still equals intMapWidth after the refused
                ' command.
                Assert.Equal(intMapWidth, AppFixture.ftnOnUi(Function() bmpMap.Width))
                Assert.Equal(strOK, apiCaller.ftnSend("load map TorreRio_Map.bmp"))
                Assert.False(boolOccupiedCell(intBestParticle, 150, 40))
            Finally
                ' The original bytes are written back and loaded so the server's settings match
                ' the file again.
                IO.File.WriteAllBytes("TorreRio_Settings.xml", bytSettings)
                apiCaller.ftnSend("load settings TorreRio_Settings.xml")
                apiCaller.ftnSend("set diameter " & sngDiameter.ToString(Globalization.CultureInfo.InvariantCulture))
                ' The shipped map is reloaded only if a different file is in use, and the
                ' temporary map is deleted.
                If strMapFileName <> "TorreRio_Map.bmp" Then apiCaller.ftnSend("load map TorreRio_Map.bmp")
                IO.File.Delete("ApiTestMap.bmp")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TransmitHandsTheRawCommandToTheBot()
        Using apiCaller As ApiCaller = ftnLoggedIn(intApi1Port)
            ' Speech goes to the PC voice stand-in, which writes it to the log.
            Assert.Equal(strOK, apiCaller.ftnSend("transmit play phrase 'api relay check'"))
            ' The synthesizer writes "Speech: " before the text, so the second space shows the
            ' text reaches it with a leading space.
            Assert.Contains("Speech:  api relay check", AppFixture.ftnLog())
        End Using
    End Sub

    <Fact>
    Public Sub WatchdogLogsAnIdleCallerOut()
        For Each intPort As Integer In {intApi1Port, intApi2Port}
            Using apiCaller As ApiCaller = ftnLoggedIn(intPort)
                ' The watchdog's check, which runs every minute, twice with no command between.
                For intCheck As Integer = 1 To 2
                    ' Two checks in a row with no command between them let the server drop the
                    ' caller; each runs on the window's thread.
                    If intPort = intApi1Port Then AppFixture.subOnUi(AddressOf subCheckForAPITimeout1) Else AppFixture.subOnUi(AddressOf subCheckForAPITimeout2)
                Next
                ' The server must close the connection within 10 seconds of the second check.
                Assert.True(apiCaller.ftnHungUp(10))
            End Using
            ' A new caller on the same port starts logged out again.
            Using apiCaller As New ApiCaller(intPort)
                Assert.Equal("PLEASE LOGIN >", apiCaller.ftnSend("get pose"))
            End Using
        Next
    End Sub
End Class
