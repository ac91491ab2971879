''' <summary>
''' The main window's status label, Tools > Debug window, Help, the toolbar, its timers and the
''' spoken phrases.
''' </summary>
<Collection("App")>
Public Class WindowToolsTests
    Private Shared ReadOnly Property frmTop As frmTorreRioTop
        Get
            Return ConfigureTests.frmTop
        End Get
    End Property

    ''' <summary>
    ''' Starts the ER1 Robot Control Center stand-in with strSettings and waits until the program's
    ''' ER1 client is connected to it.
    ''' </summary>
    Private Shared Function ftnStartRcc(ByVal strSettings As String) As Process
        Dim prcRcc As Process = Process.Start(New ProcessStartInfo("er1", strSettings) With {.UseShellExecute = False})
        Assert.True(AppFixture.ftnWaitFor(Function() classER1Client.Connected, 20), "The ER1 client did not connect")
        Return prcRcc
    End Function

    ''' <summary>
    ''' Ends the stand-in; the program is left as with no robot. The client lets the connection go
    ''' while the ER1 is not selected, and tries to connect again once it is.
    ''' </summary>
    Private Shared Sub subStopRcc(ByVal prcRcc As Process)
        boolER1Selected = False
        Dim boolDropped As Boolean = AppFixture.ftnWaitFor(Function() Not classER1Client.Connected, 20)
        boolER1Selected = True
        ' The program ends every "er1" when the arm gives up an errand (subCloseRcc).
        If Not prcRcc.HasExited Then prcRcc.Kill()
        prcRcc.WaitForExit()
        boolBotConnected = False
        Assert.True(boolDropped)
    End Sub

    <Fact>
    Public Sub StatusLabelClickAsksTheBotForBatteryAndBumpers()
        Dim strSavedVoltage As String = strStatusBotVoltage, sngSavedVoltage As Single = sngBotBatteryVoltage
        Dim prcRcc As Process = ftnStartRcc("Battery=11.5 Digital=fe")
        Try
            ' The first command after connecting logs in and is not itself sent (ftnER1_Communicate),
            ' so the first click gets the bumpers (a cleared bit is a pressed bumper) and the
            ' second the battery.
            AppFixture.subOnUi(Sub() frmTop.StatusDriving.PerformClick())
            Assert.StartsWith("OK fe", strGetDigital)
            AppFixture.subOnUi(Sub() frmTop.StatusDriving.PerformClick())
            Assert.Equal("Bot: 11.5V", strStatusBotVoltage)
            Assert.Contains("Bot: 11.5V", AppFixture.ftnOnUi(Function() frmTop.StatusDriving.Text))
        Finally
            subStopRcc(prcRcc)
            strStatusBotVoltage = strSavedVoltage
            sngBotBatteryVoltage = sngSavedVoltage
        End Try
    End Sub

    <Fact>
    Public Sub SpokenPhrasesReachThePcVoiceOrTheBot()
        ' The start says "Ready" through the PC voice, as do phrases when the PC voice is chosen.
        Assert.Contains("Speech:  Ready", AppFixture.ftnLog())
        AppFixture.subOnUi(Sub() ftnSendCommand("play phrase 'Hello there'"))
        Assert.Contains("Speech:  Hello there", AppFixture.ftnLog())
        ' Otherwise they reach the ER1's own speech.
        Dim prcRcc As Process = ftnStartRcc("")
        Try
            boolPCVoice = False
            AppFixture.subOnUi(Sub() modIF_ER1_AClient.ftnLogin())
            ' The ER1 takes the phrase ("OK"; the PC voice is not used).
            Assert.StartsWith("OK", AppFixture.ftnOnUi(Function() ftnSendCommand("play phrase 'Hello robot'")))
            Assert.DoesNotContain("Hello robot", AppFixture.ftnLog())
        Finally
            boolPCVoice = True
            subStopRcc(prcRcc)
        End Try
    End Sub

    ''' <summary>
    ''' Voice commands: lines added to the microphone's file are heard; the wake word, then
    ''' "forecast", reads the forecast from the RSS that the weather setting names.
    ''' </summary>
    <Fact>
    Public Sub VoiceCommandsAreHeardAndActedOn()
        Dim strSavedURL As String = strWeatherURL
        Try
            strWeatherURL = Path.GetFullPath("forecast_test.xml")
            File.WriteAllText(strWeatherURL, "<rss xmlns:yweather=""http://xml.weather.yahoo.com/ns/rss/1.0""><channel><item><title>Conditions now</title>" &
                              "<yweather:condition text=""Fair"" temp=""20""/><yweather:forecast high=""25"" text=""Sunny""/><yweather:forecast high=""18"" text=""Rain""/></item></channel></rss>")
            Dim intLogStart As Integer = AppFixture.ftnLog().Length
            File.AppendAllText("Microphone.txt", "torrerio" & vbLf & "forecast" & vbLf)
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnLog().Substring(intLogStart).Contains("Speech:  Conditions now.   Present conditions are Fair,   with a temperature of 20 degrees,   and a high of   25 degrees today.   Tomorrow will be  Rain,   with an expected high of   18 degrees."), 20))
        Finally
            strWeatherURL = strSavedURL
            File.Delete("forecast_test.xml")
        End Try
    End Sub

    <Fact>
    Public Sub DebugWindowShowsTheLogAndMovesTheBotByTypedCommands()
        Dim tbpSaved As typeBotPose = tbpBotPose
        Dim frmDebugWindow As frmDebug = Nothing
        Try
            AppFixture.subOnUi(Sub() frmTop.mnuSimulatedMovement.PerformClick())
            Assert.True(boolSimulatedMovement)
            AppFixture.subOnUi(Sub() frmTop.mnuViewDebug.PerformClick())
            frmDebugWindow = CType(ConfigureTests.ftnWaitForForm("Debug"), frmDebug)
            AppFixture.subOnUi(Sub()
                                   frmDebugWindow.txtCommand.Text = "move 12"
                                   frmDebugWindow.butSend.PerformClick()
                               End Sub)
            Assert.InRange(tbpBotPose.Location.X, 60S + 11S, 60S + 12S)
            Assert.Equal(90S, tbpBotPose.Location.Y)
            AppFixture.subOnUi(Sub()
                                   frmDebugWindow.txtCommand.Text = "move 90 degrees"
                                   frmDebugWindow.butSend.PerformClick()
                               End Sub)
            Assert.InRange(tbpBotPose.Orientation, 89.0F, 90.0F)
            Assert.Contains("Debug Window User Generated Command :   move 90 degrees", AppFixture.ftnOnUi(Function() frmDebugWindow.rrtxtDebugLog.Text))
        Finally
            boolStop = True
            strTypeOfMove = ""
            tbpBotPose = tbpSaved
            AppFixture.subOnUi(Sub()
                                   frmTop.mnuSimulatedMovement.PerformClick()
                                   frmTop.mnuConfigure.HideDropDown()
                                   If frmDebugWindow IsNot Nothing Then frmDebugWindow.OK_Button.PerformClick()
                               End Sub)
            boolSettingsChanged = False
        End Try
        Assert.False(boolSimulatedMovement)
    End Sub

    <Fact>
    Public Sub HelpOpensTheManualAndAboutShowsTheVersion()
        ' The stand-in viewer (stubs/bin) notes in programs_started.txt the manual it shows.
        File.Delete("programs_started.txt")
        AppFixture.subOnUi(Sub()
                               frmTop.mnuHelpContents.PerformClick()
                               frmTop.HelpToolStripButton.PerformClick()
                           End Sub)
        Dim strShown As String = "viewer " & Path.GetFullPath("../../../../docs/TorreRio User Manual.pdf")
        Assert.True(AppFixture.ftnWaitFor(Function() File.Exists("programs_started.txt") AndAlso File.ReadAllLines("programs_started.txt").Count(Function(strLine) strLine = strShown) = 2, 10))
        AppFixture.subOnUi(Sub() frmTop.mnuAbout.PerformClick())
        Dim frmAbout As AboutBox1 = CType(ConfigureTests.ftnWaitForForm("About TorreRio"), AboutBox1)
        ' The version of the program that runs (here the test runner's).
        Assert.Equal("Version " & Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString, AppFixture.ftnOnUi(Function() frmAbout.LabelVer.Text))
        AppFixture.subOnUi(Sub() frmAbout.OKButton.PerformClick())
    End Sub

    <Fact>
    Public Sub ToolbarOpenSaveAndTheirShiftAndControlVariants()
        Dim bytSettings() As Byte = File.ReadAllBytes("TorreRio_Settings.xml")
        Try
            ' Save saves the settings. (Open alone is Map > Open map, see MainWindowTests.)
            File.SetLastWriteTime("TorreRio_Settings.xml", New Date(2000, 1, 1))
            boolSettingsChanged = True
            AppFixture.subOnUi(Sub() frmTop.SaveToolStripButton.PerformClick())
            Assert.True(File.GetLastWriteTime("TorreRio_Settings.xml").Year > 2000)
            Assert.False(boolSettingsChanged)
            ' With Control held Open sets the arm test going; with Shift held Help times the
            ' Gaussian generator instead of opening the manual.
            ConfigureTests.subXdotool("search --name ^TORRERIO windowfocus --sync %1 keydown ctrl")
            AppFixture.subOnUi(Sub() frmTop.OpenToolStripButton.PerformClick())
            Assert.True(frmTop.boolArmTest)
            ConfigureTests.subXdotool("keyup ctrl keydown shift")
            File.Delete("programs_started.txt")
            AppFixture.subOnUi(Sub() frmTop.HelpToolStripButton.PerformClick())
            Assert.Contains("ftnGenerateGaussian Time", AppFixture.ftnLog())
            Assert.False(File.Exists("programs_started.txt"))
        Finally
            ConfigureTests.subXdotool("keyup ctrl keyup shift")
            frmTop.boolArmTest = False
            File.WriteAllBytes("TorreRio_Settings.xml", bytSettings)
        End Try
    End Sub

    <Fact>
    Public Sub GuiTimerDrawsTheBotAtItsPoseOnTheMap()
        ' A point of the bot's disc below the heading line, on the screen: it is the bot's green
        ' at each look, since every tick draws the bot after the map.
        Dim ptBot As Point = ConfigureTests.ftnScreenPoint(tbpBotPose.Location.X, tbpBotPose.Location.Y + 4)
        ' Over the windows the tests before opened (the video window, ...).
        AppFixture.subOnUi(Sub() frmTop.BringToFront())
        Dim ftnColour As Func(Of Color) = Function()
                                              Using bmpScreen As New Bitmap(1, 1), gScreen As Graphics = Graphics.FromImage(bmpScreen)
                                                  gScreen.CopyFromScreen(ptBot, Point.Empty, New Size(1, 1))
                                                  Return bmpScreen.GetPixel(0, 0)
                                              End Using
                                          End Function
        For intLook As Integer = 1 To 10
            Threading.Thread.Sleep(70)
            Assert.Equal(Color.Green.ToArgb, ftnColour().ToArgb)
        Next
    End Sub

    <Fact>
    Public Sub WatchdogTimerRunsItsChecks()
        ' Its first tick comes a minute after the start: a short interval brings it now. The tick
        ' shows the scanner state on the scanner window and puts its own interval back.
        AppFixture.subOnUi(Sub()
                               My.MyProject.Forms.classScanner.tsslKinectStatus.Text = ""
                               frmTop.timerWatchDog.Interval = 100
                           End Sub)
        Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() frmTop.timerWatchDog.Interval = 60000 And My.MyProject.Forms.classScanner.tsslKinectStatus.Text <> ""), 30))
        Assert.Equal("No Scanner", AppFixture.ftnOnUi(Function() My.MyProject.Forms.classScanner.tsslKinectStatus.Text))
        Assert.Equal(Color.Red, AppFixture.ftnOnUi(Function() My.MyProject.Forms.classScanner.tsslKinectStatus.ForeColor))
    End Sub
End Class
