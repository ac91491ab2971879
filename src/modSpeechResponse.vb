' Turns recognised speech text into robot actions and spoken replies. subSpeechInitialize starts
' recognition once. After that, subVoiceParse handles each recognised string: it matches keywords
' with InStr in a fixed priority order. Depending on the match it docks, localizes, drives, turns,
' reports status, opens a web stream or passes the text on as a raw command. It reads and writes
' shared variables such as tbpBotPose, tmcDestination, boolPause and the battery readings. The
' reply procedures pick a phrase at random and send it through ftnSendCommand as a "play phrase"
' command with the text wrapped in single quotes.
Imports System.Runtime.InteropServices

Namespace TorreRio
Module modSpeechResponse

#Region "Declarations"

    ''' <summary>
    ''' Binds the ANSI entry point ShellExecuteA from shell32.dll through a classic Declare
    ''' statement.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
    (ByVal hwnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, _
    ByVal nShowCmd As Long) As Long


#End Region

#Region "One time initialization"
    ''' <summary>
    ''' Run once at startup to begin listening; recognised text is expected to arrive later through
    ''' subVoiceParse.
    ''' </summary>
    Public Sub subSpeechInitialize()
        ' Any error raised by subStartSpeechRecognition is ignored and the sub returns normally,
        ' so the caller cannot tell whether recognition actually started.
        On Error Resume Next
        Call subStartSpeechRecognition()
    End Sub
#End Region


#Region "Parse voice command"


    ''' <summary>
    ''' ByRef is needed because the last step overwrites the caller's string with a single space.
    ''' The first keyword matched in the ElseIf chain wins, so a phrase such as "command stop and
    ''' dock" docks rather than stops.
    ''' </summary>
    Public Sub subVoiceParse(ByRef strVoiceCommand As String)
        ' With Resume Next, a failing step just moves on to the next line. The coordinate move
        ' below relies on this, reading Err.Number after its conversions instead of catching
        ' exceptions.
        On Error Resume Next

        Dim strTime As String
        Dim strForecast As String
        Dim Words As String()
        Dim tbpTempBotPose As typeBotPose

        ' The raw recognised text is stored before any parsing, so it is kept even when no command
        ' branch matches.
        strStatusDriving = strVoiceCommand
        ' Only the first line before a carriage return is split into words.
        Words = strVoiceCommand.Split(Chr(13))
        ' Example: "command move 90 degrees" gives Words(0)="command", Words(1)="move",
        ' Words(2)="90" and Words(3)="degrees". The numeric arguments are therefore read from
        ' index 2 onward.
        Words = Words(0).Split(Chr(32))

        ' Commands are acted on only when this runs on the thread that owns frmTorreRioTop. From any
        ' other thread only the "distance" branch below can run.
        If InStr(strVoiceCommand, "command") And frmTorreRioTop.InvokeRequired = False Then
            ' Docking is checked first, so any command that also contains "dock" never reaches the
            ' later branches.
            If InStr(strVoiceCommand, "dock") <> 0 Then
                frmDock.subDock()

            ElseIf InStr(strVoiceCommand, "localize") <> 0 Then
                ' The current pose is passed in and the localized pose replaces it.
                tbpBotPose = ftnLocalize_Top(tbpBotPose)

            ElseIf InStr(strVoiceCommand, "pause") <> 0 Then
                ' Each "pause" command flips the flag, so saying it twice returns to normal
                ' operation.
                boolPause = Not (boolPause)
                ' Only entering pause mode is announced and logged; leaving it is silent.
                If boolPause = True Then Call ftnSendCommand("play phrase 'I am in pause mode.'")
                If boolPause = True Then Call frmDebug.subWriteLogs(Color.Black, Now & "    >>>>  PAUSE voice command received  >>> ")

            ElseIf InStr(strVoiceCommand, "fox news") And InStr(strVoiceCommand, "for new") <> 1 Then
                Call ftnSendCommand("play phraseA 'Starting fox news.'")
                ' Process.Start passes the address to the shell, which opens it in the default
                ' browser.
                System.Diagnostics.Process.Start(" http://affiliates.foxnewsradio.com/radio/player.html")
            ElseIf InStr(strVoiceCommand, "npr news") And InStr(strVoiceCommand, "for new") <> 1 Then
                Call ftnSendCommand("play phraseA 'Starting n p r news.'")
                System.Diagnostics.Process.Start("http://www.npr.org/player/v2/mediaPlayer.html?action=1&t=4&islist=false")
            ElseIf InStr(strVoiceCommand, "bbc news") And InStr(strVoiceCommand, "for new") <> 1 Then
                Call ftnSendCommand("play phraseA 'Starting b b c news.'")
                System.Diagnostics.Process.Start("http://tunein.com/radio/Newshour-(BBC)-p5/")
            ElseIf InStr(strVoiceCommand, "news") And InStr(strVoiceCommand, "for new") <> 1 Then
                Call ftnSendCommand("play phraseA 'Starting news.'")
                ' Falls back to the shared strNewsURL setting when no particular station was
                ' named.
                System.Diagnostics.Process.Start(strNewsURL)

            ElseIf InStr(strVoiceCommand, "forecast") <> 0 Then
                ' The forecast text is fetched from the weather feed at strWeatherURL.
                strForecast = ftnGetWeatherRSS(strWeatherURL)
                ' Apostrophes are stripped because the phrase is wrapped in single quotes in the
                ' command string; an apostrophe inside it would end the phrase early.
                strForecast = Replace(strForecast, "'", "")
                Call ftnSendCommand("play phrase '" & strForecast & "'")
            ElseIf InStr(strVoiceCommand, "time") <> 0 Then
                ' Uses the current culture's short time format, for example "3:05 PM".
                strTime = Date.Now.ToShortTimeString
                Call ftnSendCommand("play phrase '" & strTime & "'")
            ElseIf InStr(strVoiceCommand, "stop") <> 0 Then
                'stop immediately
                tbpBotPose = ftnBotStop(tbpBotPose)
                ' After stopping, the robot announces it and then re-localizes so the pose matches
                ' where it actually halted.
                Call ftnSendCommand("play phrase 'I am stopped'")
                tbpBotPose = ftnLocalize_Top(tbpBotPose)

            ElseIf InStr(strVoiceCommand, "move") <> 0 And InStr(strVoiceCommand, ",") <> 0 And UBound(Words) >= 3 Then
                Dim shtX As Short
                Dim shtY As Short
                ' Clearing Err first means only a failure in the two conversions below can block
                ' the drive.
                Information.Err.Clear()
                shtX = CShort(Words(2))
                shtY = CShort(Words(3))
                ' A word that is not a number, or one outside the Short range of -32768 to 32767,
                ' makes CShort raise an error. Resume Next then sets Err, and the destination is
                ' left unchanged.
                If Information.Err.Number = 0 Then
                    ' The destination is stored before drawing and driving because both calls
                    ' below receive tmcDestination.
                    tmcDestination.X = shtX
                    tmcDestination.Y = shtY

                    'update the map drawing
                    Call subDrawDestination(tmcDestination)
                    'Now drive to the new destination
                    Call subDriveToDestination_Top(tmcDestination) 'this is a equiv. to the comand 'drive'
                End If

            ElseIf InStr(strVoiceCommand, "report") <> 0 Then
                'return the status
                'get the battery voltage and status
                Call ftnSendCommand("battery")
                ' Both the robot voltage and the laptop percentage are tested, and the worse one
                ' decides. Example: 11.6 V with 95% is not low (11.6 ≥ 11.4 and 95 ≥ 40), but 11.6
                ' < 11.9 makes it "OK". A reading of 12.1 V with 95% is "full".
                If sngBotBatteryVoltage < 11.4 Or sngLaptopBatteryPercent < 40 Then
                    Call ftnSendCommand("play phrase 'Battery is low'")
                ElseIf sngBotBatteryVoltage < 11.9 Or sngLaptopBatteryPercent < 90 Then
                    Call ftnSendCommand("play phrase 'Battery is OK'")
                Else
                    Call ftnSendCommand("play phrase 'Battery is full'")
                End If
                ' The pause between the battery phrase and the location phrase is only inserted on
                ' the thread that owns the main form.
                If frmTorreRioTop.InvokeRequired = False Then Call subWait(300)
                ' The checks run in priority order: docked, then docking, then driving, then lost.
                ' If none holds, no location phrase is spoken.
                If ftnMapLocationsEqual(tbpBotPose.Location, tmcDock) Or boolDocked = True Then
                    Call ftnSendCommand("play phrase 'I am at my docking station'")
                ElseIf boolDock = True Then
                    Call ftnSendCommand("play phrase 'I am docking'")
                ElseIf boolDrivingToDestination = True Then
                    Call ftnSendCommand("play phrase 'I am driving to destination'")
                ElseIf ftnIAmLost(tbpBotPose) = True Then
                    Call ftnSendCommand("play phrase 'I am lost'")
                End If
                ' Pause is reported on its own, after any location phrase, whatever that phrase
                ' was.
                If boolPause = True Then
                    Call ftnSendCommand("play phrase 'I am in pause mode'")
                End If
            ElseIf InStr(strVoiceCommand, "funny") <> 0 Then
                ' The reply procedures below choose their own phrase at random.
                Call subJoke()
            ElseIf InStr(strVoiceCommand, "thanks") <> 0 Then
                Call subThanks()
            ElseIf InStr(strVoiceCommand, "hello") <> 0 Then
                Call subHi()
            ElseIf InStr(strVoiceCommand, "goodbye") <> 0 Then
                Call subGoodBye()


            Else
                'do the remainder only if not accelerometer

                If InStr(strVoiceCommand, "move") <> 0 And InStr(strVoiceCommand, "degrees") <> 0 And UBound(Words) >= 2 Then
                    ' The current pose is copied so that it can be passed as the start while the
                    ' copy, with the new heading, is the target. Example: "command move 90
                    ' degrees" with orientation 300 passes 390 to ftnConvertTo360.
                    tbpTempBotPose = tbpBotPose
                    tbpTempBotPose.Orientation = ftnConvertTo360(tbpTempBotPose.Orientation + Val(Words(2)))
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTempBotPose)

                ElseIf InStr(strVoiceCommand, "move") <> 0 Then
                    ' Only the location of the copy is replaced; its orientation stays that of the
                    ' current pose.
                    tbpTempBotPose = tbpBotPose
                    'assume this command is centimenters or inches
                    If InStr(strVoiceCommand, " cm") <> 0 Then
                        ' Val reads the leading number of Words(2), so "command move 30 cm"
                        ' converts 30 centimetres to map units. A word like "ten" gives Val = 0.
                        tbpTempBotPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, ftnCmToMapUnits(Val(Words(2))))
                        tbpBotPose = ftnBotFwd(tbpBotPose, tbpTempBotPose)
                    Else
                        ' Any move without " cm" is treated as inches. For example, "command move
                        ' 12" converts 12 inches.
                        tbpTempBotPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, ftnInchesToMapUnits(Val(Words(2))))
                        tbpBotPose = ftnBotFwd(tbpBotPose, tbpTempBotPose)
                    End If

                Else
                    ' Unrecognised commands are forwarded as raw text once the prefix and "OK" are
                    ' removed. Example: "command battery" is sent as "battery".
                    strVoiceCommand = Replace(strVoiceCommand, "command ", "")
                    strVoiceCommand = Replace(strVoiceCommand, "OK", "")
                    Call ftnSendCommand(strVoiceCommand)
                End If
            End If

            ' The GUI is refreshed after every command branch, including the raw fallback, but not
            ' after the distance branch.
            Call frmTorreRioTop.subGuiUpdate()

        ElseIf UBound(Words) >= 2 And InStr(strVoiceCommand, "distance") <> 0 Then
            ' Reached when the text has no "command", or when this runs off the form's thread.
            ' Example: "distance 12 -5" with at least three words sets X from 12 cm and Y from -5
            ' cm. A non-numeric word gives 0.
            tmcAccelerometerDistance.X = ftnCmToMapUnits(Val(Words(1)))
            tmcAccelerometerDistance.Y = ftnCmToMapUnits(Val(Words(2)))
        End If


        ' Clears the caller's variable so the same text is not parsed again.
        strVoiceCommand = " "

    End Sub  'Voice Parse

#End Region

#Region "Speech response procedures"

    ''' <summary>
    ''' Random.Next excludes its upper bound, so (1, 9) picks one of the eight greetings in cases 1
    ''' to 8.
    ''' </summary>
    Public Sub subHi()
        Dim intRandom As Integer
        ' If sending the phrase fails, the error is ignored and the sub returns silently.
        On Error Resume Next

        'Create Random Object
        Dim rnd As System.Random = New System.Random()

        ' get random number
        intRandom = rnd.Next(1, 9)

        ' process random number
        Select Case intRandom
            Case 1
                Call ftnSendCommand("play phrase 'Hi.'")
            Case 2
                Call ftnSendCommand("play phrase 'Hello.'")
            Case 3
                Call ftnSendCommand("play phrase 'Good to see you.'")
            Case 4
                Call ftnSendCommand("play phrase 'Whats up?'")
            Case 5
                Call ftnSendCommand("play phrase 'How are you today?'")
            Case 6
                Call ftnSendCommand("play phrase 'Bonjour.'")
            Case 7
                Call ftnSendCommand("play phrase 'Good Day.'")
            Case 8
                Call ftnSendCommand("play phrase 'Greetings.'")
            Case Else
                Call ftnSendCommand("play phrase 'Hey.'")
        End Select
    End Sub

    ''' <summary>
    ''' Next(1, 10) yields 1 to 9, one of the nine farewells in cases 1 to 9.
    ''' </summary>
    Public Sub subGoodBye()

        Dim intRandom As Integer
        On Error Resume Next

        'Create Random Object
        Dim rnd As System.Random = New System.Random()

        ' get random number
        intRandom = rnd.Next(1, 10)

        ' process random number
        Select Case intRandom
            Case 1
                Call ftnSendCommand("play phrase 'Bye.'")
            Case 2
                Call ftnSendCommand("play phrase 'Good Bye.'")
            Case 3
                Call ftnSendCommand("play phrase 'See you later.'")
            Case 4
                Call ftnSendCommand("play phrase 'Until next time.'")
            Case 5
                Call ftnSendCommand("play phrase 'Take care.'")
            Case 6
                Call ftnSendCommand("play phrase 'Cheerio.'")
            Case 7
                Call ftnSendCommand("play phrase 'Bye Bye.'")
            Case 8
                Call ftnSendCommand("play phrase 'So Long.'")
            Case 9
                Call ftnSendCommand("play phrase 'hasta la vista, baby.'")
            Case Else
                Call ftnSendCommand("play phrase 'Adios.'")
        End Select
    End Sub


    ''' <summary>
    ''' Next(1, 13) yields 1 to 12, choosing among the twelve numbered replies.
    ''' </summary>
    Public Sub subThanks()

        Dim intRandom As Integer
        On Error Resume Next

        'Create Random Object
        Dim rnd As System.Random = New System.Random()

        ' get random number
        intRandom = rnd.Next(1, 13)

        ' process random number
        Select Case intRandom
            Case 1
                Call ftnSendCommand("play phrase 'You are welcome.'")

            Case 2
                Call ftnSendCommand("play phrase 'You are most welcome.'")

            Case 3
                Call ftnSendCommand("play phrase 'No problem.'")

            Case 4
                Call ftnSendCommand("play phrase 'Glad to be of service.'")

            Case 5
                Call ftnSendCommand("play phrase 'Your wish is my command.'")

            Case 6
                Call ftnSendCommand("play phrase 'Any time.'")

            Case 7
                Call ftnSendCommand("play phrase 'My pleasure.'")

            Case 8
                Call ftnSendCommand("play phrase 'Dont mention it.'")

            Case 9
                Call ftnSendCommand("play phrase 'It was nothing.'")

            Case 10
                Call ftnSendCommand("play phrase 'Not at all.'")

            Case 11
                Call ftnSendCommand("play phrase 'No worries.'")

            Case 12
                Call ftnSendCommand("play phrase 'no problemo.'")

            Case Else
                Call ftnSendCommand("play phrase 'Youre welcome.'")
        End Select
    End Sub

    ''' <summary>
    ''' Next(1, 26) yields 1 to 25, one per numbered joke. Each joke is spoken as separate phrases
    ''' with subWait pauses between them.
    ''' </summary>
    Public Sub subJoke()

        Dim intRandom As Integer
        On Error Resume Next

        'Create Random Object
        Dim rnd As System.Random = New System.Random()

        ' get random number
        intRandom = rnd.Next(1, 26)
        ' subDoEventsIfMainThread is called here and after each wait, so pending events are
        ' handled while the joke is spoken.
        Call subDoEventsIfMainThread()

        ' process random number
        Select Case intRandom
            ' This joke waits 1500 ms before the punch line, three times the 500 ms used by the
            ' others.
            Case 1
                Call ftnSendCommand("play phrase 'Two robots are working.'")
                Call subWait(1500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'One says to the other, You are such a tool.'")


            ' The three sentences are sent as separate phrases with 500 ms waits between them, so
            ' the punch line comes last.
            Case 2
                'A robot walks into a bar and orders a drink.  The bartender says, hey. we do not serve robots.  
                '      And the robot says, Oh, but someday you will.
                Call ftnSendCommand("play phrase 'A robot walks into a bar and orders a drink.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The bartender says, hey. we do not serve robots.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()

                Call ftnSendCommand("play phrase 'And the robot says, Oh, but someday you will.'")

            ' This joke is the longest, with eleven phrases each followed by a 500 ms wait. It
            ' blocks the caller for at least five and a half seconds.
            Case 3
                'A man buys a lie detector robot that slaps people who lie.  He decides to try it out at dinner.  
                '      Dad asks his son, Where were you today? The son says, At school.
                '      The Robot slaps son.  Ok, I went to the movies.
                '      Dad says, Which one?  The son says, Toy Story.  The Robot slaps son again.  
                '      Ok, it was A Day with a Porn Star.  Dad says,  When I was your age, I did not even know what porn was.  
                '      The Robot slaps dad.  Mom says, HA HA! After all, he is your son.  
                '      The Robot slaps mom
                Call ftnSendCommand("play phrase 'A man buys a lie detector robot that slaps people who lie.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'He decides to try it out at dinner.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Dad asks his son, Where were you today?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The son says, At school.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The Robot slaps son. Ok, I went to the movies.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Dad says, Which one?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The son says, Toy Story. The Robot slaps son again.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Ok, it was A Day with a Porn Star.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Dad says,  When I was your age, I did not even know what porn was.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The Robot slaps dad.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Mom says, HA HA! After all, he is your son.'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The Robot slaps mom'")
                Call subWait(500)
                Call subDoEventsIfMainThread()

            ' Cases 4 to 25 all follow the same question-then-answer pattern: one phrase, a 500 ms
            ' wait, event handling, then the answer.
            Case 4
                Call ftnSendCommand("play phrase ' what do robots like to eat?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'microchips'")
            Case 5
                Call ftnSendCommand("play phrase ' Why did the robot cross the road?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'He was programmed to chase the chicken!'")


            Case 6
                Call ftnSendCommand("play phrase ' What is a robots favorite type of music?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Heavy metal!'")

            Case 7
                Call ftnSendCommand("play phrase '  Why did the robot go back to robot school?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Because his skills were getting a little rusty!'")

            Case 8
                Call ftnSendCommand("play phrase 'Why are robots never afraid?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Because they have nerves of steel!'")

            Case 9
                Call ftnSendCommand("play phrase 'Why is a robot mechanic never lonely?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Because he is always making new friends!'")

            Case 10
                Call ftnSendCommand("play phrase 'What did the man say to his dead robot?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Rust in peace.'")
            Case 11
                ' The answer phrase is sent only after the wait, so the question is heard first.
                Call ftnSendCommand("play phrase 'What do you get when you cross a robot and a tractor?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'A trans farmer.'")
            Case 12
                Call ftnSendCommand("play phrase 'Why did the robot act crazy?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Because he had a screw loose.'")
            Case 13
                Call ftnSendCommand("play phrase 'Do robots have sisters?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'No, just transistors.'")
            Case 14
                Call ftnSendCommand("play phrase 'What do you call a robot that always takes the longest route round ?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'R2 detour.'")
            Case 15
                Call ftnSendCommand("play phrase 'What is a zombies favorite toy?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'A DEADY bear!'")
            Case 16
                Call ftnSendCommand("play phrase 'Why did the zombie ignore all his new Facebook friends?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'He was still DIGESTING all his old Facebook friends!'")
            Case 17
                Call ftnSendCommand("play phrase 'Who did the zombie take out for dinner?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'His GHOULfriend!'")
            Case 18
                Call ftnSendCommand("play phrase 'What kind of candy do zombies refuse to eat?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'LIFE Savers!'")
            Case 19
                Call ftnSendCommand("play phrase 'Where do zombies go swimming?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The DEAD Sea!'")
            Case 20
                Call ftnSendCommand("play phrase 'Where do most zombies live?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'On DEAD end streets!'")
            Case 21
                Call ftnSendCommand("play phrase 'Where is the safest place in your home from a zombie?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'The LIVING room!'")
            Case 22
                Call ftnSendCommand("play phrase 'What did the zombie say before his fight?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Do you want a PIECE of me?'")
            Case 23
                Call ftnSendCommand("play phrase 'How do you know a zombie is tired?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'Hes DEAD on his feet!'")
            Case 24
                Call ftnSendCommand("play phrase 'Why did the zombie cross the road?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'He wanted to EAT the chicken!'")
            ' The last numbered joke matches the upper value 25 that Next(1, 26) can return.
            Case 25
                Call ftnSendCommand("play phrase 'Why was the zombie afraid to cross the road?'")
                Call subWait(500)
                Call subDoEventsIfMainThread()
                Call ftnSendCommand("play phrase 'He had LOST his GUTS!'")
            Case Else
                Call ftnSendCommand("play phrase 'Error.  Joke not found'")
        End Select
    End Sub

#End Region

End Module
End Namespace
