' Turns a stream of single spoken words into robot command strings. subStartSpeechRecognition
' loads a grammar in which each recognition is exactly one word from a fixed list, so
' reco_SpeechRecognized builds each command across several recognitions in the shared
' strVoiceCommand. The wake word "torrerio" starts a command as "command ", and later words either
' finish it, passing a fixed string to subVoiceParse, or extend it through subVoiceAddWord,
' subMovement and subNumbers. Spoken numbers are built up in intVoiceNumber by
' subUpdateVoiceNumber, which rewrites the digits at the end of the string. A deadline in timeOut
' drops an unfinished command, and subVoiceError clears all of this state.
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports System.Speech.Recognition.SrgsGrammar

Namespace TorreRio
Module modSpeechRecognition

    ''' <summary>
    ''' Command being built: "command " after the wake word, " " after a timeout reset and "" after
    ''' an error. Every later check looks for "command" with InStr, so the last two states ignore
    ''' all words until the wake word is heard again.
    ''' </summary>
    Dim strVoiceCommand As String = "" 'initialize 
    ''' <summary>
    ''' Value of the number spoken so far. Its range is that of Short, and CShort raises an overflow
    ''' error for any result past 32767.
    ''' </summary>
    Dim intVoiceNumber As Short = 0
    ''' <summary>
    ''' WithEvents lets reco_SpeechRecognized receive this engine's SpeechRecognized events.
    ''' </summary>
    Public WithEvents reco As New SpeechRecognitionEngine 'declare new instance
    ''' <summary>
    ''' Deadline for the next word. A recognition arriving after it resets the command, and setting
    ''' it a month ahead keeps that reset from firing.
    ''' </summary>
    Dim timeOut As DateTime
    ''' <summary>
    ''' Holds the last value passed to subUpdateVoiceNumber.
    ''' </summary>
    Dim intLastDigit As Integer = 0
    ''' <summary>
    ''' True when the last number word was a nonzero multiple of ten, so the next number word is
    ''' added rather than shifted in.
    ''' </summary>
    Dim boolLastDigitWasDecade As Boolean = False

    'define speech recognition grammer and start recognition
    Public Sub subStartSpeechRecognition()

        ' Any failing step below is skipped and the setup goes on with the next one.
        On Error Resume Next
        Dim docVoice As New SrgsDocument
        Dim ruleVoice As New SrgsRule("GotAVoice")
        ' One alternative matches one word, so a phrase such as "twenty five" arrives as two
        ' separate recognitions.
        Dim oneOf As New SrgsOneOf("destination", _
                                   "stop", "right", "left", "pausemode", _
                                   "inches", "centimeters", "degrees", _
                                   "up", "down", "elevate", "comma", "enter", _
                                   "recharge", "status", "localize", _
                                   "telltime", "forecast", _
                                   "minus", "one", "two", _
                                   "to", "too", "three", _
                                   "four", "five", "six", "seven", "eight", _
                                   "nine", "ten", "zero", "eleven", _
                                   "twelve", "thirteen", "fourteen", "fifteen", _
                                   "sixteen", "seventeen", "eighteen", _
                                   "nineteen", "teen", "twenty", "thirty", "forty", _
                                   "fifty", "sixty", "seventy", "eighty", _
                                   "ninety", "hundred", "thousand", "million", _
                                   "newscast", "npr", "bbc", "foxnews", _
                                   "batchfile", "funny", "proceed", _
                                   "torrerio", "thankyou", "goodbye", "hello")
        ruleVoice.Add(oneOf)
        docVoice.Rules.Add(ruleVoice)
        ' The grammar is built from the document's root rule, so this rule must be set as root.
        docVoice.Root = ruleVoice
        reco.LoadGrammar(New Grammar(docVoice))
        reco.SetInputToDefaultAudioDevice()
        ' Multiple mode keeps recognizing after each result instead of stopping after the first.
        reco.RecognizeAsync(RecognizeMode.Multiple)
        timeOut = Now().AddMonths(1)    'prevent action on start
    End Sub

    Public Sub subSpeechEnableChange()

        On Error Resume Next
        ' Recognition follows boolVoiceCommandEnable, started in multiple mode so it keeps listening after
        ' each result.
        If boolVoiceCommandEnable = True Then
            reco.RecognizeAsync(RecognizeMode.Multiple)
        Else
            reco.RecognizeAsyncStop()
        End If
    End Sub

    ''' <summary>
    ''' A word is handled only while voice commands are enabled. The timeout check runs first, so a
    ''' word arriving late is still processed after the reset, but only the wake word can take
    ''' effect on " ".
    ''' </summary>
    Private Sub reco_SpeechRecognized(ByVal sender As Object, ByVal e As System.Speech.Recognition.RecognitionEventArgs) Handles reco.SpeechRecognized

        On Error Resume Next
        If boolVoiceCommandEnable = True Then
            If boolDebugSpeech = True Then
                frmDebug.subWriteLogs(Color.Black, Now() & " new speech = " & e.Result.Text)
            End If

            ' Three beeps mean an unfinished command expired. An idle command is simply reset
            ' without sound.
            If Now > timeOut Then   'reset voice command after timeout
                If InStr(strVoiceCommand, "command") Then
                    If boolMute = False Then Beep() 'beep to indicate timeout
                    If boolMute = False Then Beep() 'beep to indicate timeout
                    If boolMute = False Then Beep() 'beep to indicate timeout
                End If
                strVoiceCommand = " "   'reset voice command
                timeOut = Now().AddSeconds(15)
            End If

            ' Wake word: starts a fresh command, copies the current intAudioAngle into
            ' intAudioAngleLatch and allows 7 seconds for the next word.
            If e.Result.Text = "torrerio" Then
                strVoiceCommand = "command "
                intVoiceNumber = 0
                intAudioAngleLatch = intAudioAngle
                timeOut = Now().AddSeconds(7)
                If boolMute = False Then Beep() 'beep to indicate start of command
            ElseIf InStr(strVoiceCommand, "command") Then
                ' Single-word commands send a fixed string to subVoiceParse. News sources and
                ' batch go through subVoiceAddWord, which only accepts them directly after the
                ' wake word.
                Select Case e.Result.Text
                    Case "status"
                        subVoiceParse("command report")
                    Case "thankyou"
                        subVoiceParse("command thanks")
                    Case "byebye"
                        subVoiceParse("command goodbye")
                    Case "goodbye"
                        subVoiceParse("command goodbye")
                    Case "hello"
                        subVoiceParse("command hello")
                    Case "localize"
                        subVoiceParse("command localize")
                    Case "foxnews"
                        subVoiceAddWord("command ", "fox")
                    Case "npr"
                        subVoiceAddWord("command ", e.Result.Text)
                    Case "bbc"
                        subVoiceAddWord("command ", e.Result.Text)
                    ' Completes a news request. For example, "torrerio", "foxnews", "newscast"
                    ' gives "command fox news" and "torrerio", "newscast" gives "command news".
                    ' Any other state is an error.
                    Case "newscast"
                        If strVoiceCommand = "command " Then
                            strVoiceCommand &= "news"
                            subVoiceParse(strVoiceCommand)
                        ElseIf strVoiceCommand = "command fox " Then
                            strVoiceCommand = "command fox news"
                            subVoiceParse(strVoiceCommand)
                        ElseIf strVoiceCommand = "command bbc " Then
                            strVoiceCommand = "command bbc news"
                            subVoiceParse(strVoiceCommand)
                        ElseIf strVoiceCommand = "command npr " Then
                            strVoiceCommand = "command npr news"
                            subVoiceParse(strVoiceCommand)
                        Else
                            subVoiceError()
                        End If
                    Case "forecast"
                        subVoiceParse("command forecast")
                    Case "telltime"
                        subVoiceParse("command time")
                    Case "recharge"
                        subVoiceParse("command dock")
                    Case "elevate"
                        ' Gives 15 seconds for the number or direction that follows.
                        timeOut = Now().AddSeconds(15)
                        subVoiceAddWord("command ", e.Result.Text)
                    Case "up"
                        If Not K_Sensor Is Nothing Then
                            ' Works only directly after "elevate". Appending "up" changes the
                            ' string, so a second "up" is an error. The sensor tilt moves 5 at a
                            ' time, and nothing happens when K_Sensor is Nothing.
                            If strVoiceCommand = "command elevate " Then
                                strVoiceCommand &= e.Result.Text
                                K_Sensor.ElevationAngle = K_Sensor.ElevationAngle + 5
                            Else
                                subVoiceError()
                            End If
                        End If
                    Case "down"
                        If Not K_Sensor Is Nothing Then
                            If strVoiceCommand = "command elevate " Then
                                strVoiceCommand &= e.Result.Text
                                K_Sensor.ElevationAngle = K_Sensor.ElevationAngle - 5
                            Else
                                subVoiceError()
                            End If
                        End If
                    Case "batchfile"
                        subVoiceAddWord("command ", "batch")
                    Case "proceed"
                        ' InStr returns a position, and a nonzero position counts as true here.
                        ' Both "move" and "batch" commands are parsed on "proceed".
                        If InStr(strVoiceCommand, "command") And (InStr(strVoiceCommand, "move") Or InStr(strVoiceCommand, "batch")) Then
                            subVoiceParse(strVoiceCommand)
                        Else
                            subVoiceError()
                        End If

                        ' Runs kbatchN.bat from the current directory, where N is the spoken
                        ' number. For example, "torrerio", "batchfile", "three", "proceed" builds
                        ' "command batch 3" and starts kbatch3.bat if Dir finds it.
                        If InStr(strVoiceCommand, "command") And InStr(strVoiceCommand, "batch") Then
                            If Dir("kbatch" & CStr(intVoiceNumber) & ".bat") <> "" Then
                                Process.Start("kbatch" & CStr(intVoiceNumber) & ".bat")
                                ftnSendCommand("play phrase 'batch file started: kbatch" & CStr(intVoiceNumber) & ".bat.'")
                            Else
                                ftnSendCommand("play phrase 'ERROR.  File not found.'")
                            End If
                        End If

                    Case "funny"
                        subVoiceParse("command funny")
                    Case Else
                        ' Every other word goes to both routines. Each one ignores words it does
                        ' not list.
                        subNumbers(e.Result.Text)
                        subMovement(e.Result.Text)
                End Select
            End If

            ' Mirrors the command into strStatusDriving, including the "" left by an error, but
            ' not the " " of a reset.
            If strVoiceCommand <> " " Then strStatusDriving = strVoiceCommand
        End If
    End Sub

    ''' <summary>
    ''' Appends the word and a space only when the command is exactly strRequired, so "command "
    ''' plus "move" gives "command move ". Any other state is an error.
    ''' </summary>
    Public Sub subVoiceAddWord(ByVal strRequired As String, ByVal strRecognized As String)
        If strVoiceCommand = strRequired Then
            strVoiceCommand &= strRecognized & " "
        Else
            subVoiceError()
        End If
    End Sub

    ''' <summary>
    ''' Appends the letter with no separating space. Any other string is ignored.
    ''' </summary>
    Public Sub subAlphabet(ByVal strCommand As String)
        Select Case strCommand
            Case "b"
                strVoiceCommand &= "b"
            Case "c"
                strVoiceCommand &= "c"
            Case "n"
                strVoiceCommand &= "n"
            Case "p"
                strVoiceCommand &= "p"
            Case "r"
                strVoiceCommand &= "r"
        End Select
    End Sub
    Public Sub subMovement(ByVal strCommand As String)
        Select Case strCommand
            Case "stop"
                subVoiceParse("command stop")
            Case "pausemode"
                subVoiceParse("command pause")
            ' Directly after the wake word, "right" starts "command move -", so the following
            ' number is read as negative. After "destination" it completes a fixed 45-degree turn.
            Case "right"
                If strVoiceCommand = "command " Then
                    strVoiceCommand &= "move -"
                ElseIf strVoiceCommand = "command move " Then
                    strVoiceCommand = "command move -45 degrees"
                    subVoiceParse(strVoiceCommand)
                Else
                    subVoiceError()
                End If
            Case "left"
                ' Directly after the wake word, "left" leaves "command move " ready for a number.
                ' A second "left" then matches the next branch and completes a 45-degree turn.
                If strVoiceCommand = "command " Then
                    strVoiceCommand &= "move "
                ElseIf strVoiceCommand = "command move " Then
                    strVoiceCommand = "command move 45 degrees"
                    subVoiceParse(strVoiceCommand)
                Else
                    subVoiceError()
                End If
            Case "destination"
                timeOut = Now().AddSeconds(15)
                subVoiceAddWord("command ", "move")
            Case "degrees"
                ' For elevate commands the sensor is also set straight to the spoken number. For
                ' example, "elevate", "ten", "degrees" sets the angle to 10. Neither kind of
                ' command is passed to subVoiceParse here.
                If InStr(strVoiceCommand, "move") Or InStr(strVoiceCommand, "elevate") Then
                    strVoiceCommand &= " degrees"
                    If Not K_Sensor Is Nothing Then
                        If InStr(strVoiceCommand, "command elevate") Then
                            K_Sensor.ElevationAngle = CInt(intVoiceNumber)
                        End If
                    End If
                End If
            Case "inches"
                ' The unit word ends the command and sends it to be parsed.
                strVoiceCommand &= " i"
                subVoiceParse(strVoiceCommand)
            Case "centimeters"
                strVoiceCommand &= " cm"
                subVoiceParse(strVoiceCommand)
            Case "enter"
                ' Separates numbers within a move command: a space is appended and the number
                ' restarts at zero, so the next digits start a new value.
                If InStr(strVoiceCommand, "move") Then
                    timeOut = Now().AddSeconds(15)
                    strVoiceCommand &= " "
                    intVoiceNumber = 0
                Else
                    subVoiceError()
                End If
            Case "comma"
                If InStr(strVoiceCommand, "move") Then
                    timeOut = Now().AddSeconds(15)
                    strVoiceCommand &= " "
                    intVoiceNumber = 0
                Else
                    subVoiceError()
                End If
            Case ","
                If InStr(strVoiceCommand, "move") Then
                    timeOut = Now().AddSeconds(15)
                    strVoiceCommand &= " "
                    intVoiceNumber = 0
                Else
                    subVoiceError()
                End If
        End Select

    End Sub
    Public Sub subNumbers(ByVal strNumber As String)
        ' Number words count only inside move, elevate or batch commands. "minus" adds just a sign
        ' to the text and does not change intVoiceNumber.
        If InStr(strVoiceCommand, "move") Or InStr(strVoiceCommand, "elevate") Or InStr(strVoiceCommand, "batch") Then
            Select Case strNumber
                Case "minus"
                    strVoiceCommand &= "-"
                Case "zero"
                    subUpdateVoiceNumber(0)
                Case "one"
                    subUpdateVoiceNumber(1)
                Case "two"
                    subUpdateVoiceNumber(2)
                ' "to" and "too" are read as two.
                Case "to"
                    subUpdateVoiceNumber(2)
                Case "too"
                    subUpdateVoiceNumber(2)
                Case "three"
                    subUpdateVoiceNumber(3)
                Case "four"
                    subUpdateVoiceNumber(4)
                Case "five"
                    subUpdateVoiceNumber(5)
                Case "six"
                    subUpdateVoiceNumber(6)
                Case "seven"
                    subUpdateVoiceNumber(7)
                Case "eight"
                    subUpdateVoiceNumber(8)
                Case "nine"
                    subUpdateVoiceNumber(9)
                Case "ten"
                    subUpdateVoiceNumber(10)
                Case "eleven"
                    subUpdateVoiceNumber(11)
                Case "twelve"
                    subUpdateVoiceNumber(12)
                Case "thirteen"
                    subUpdateVoiceNumber(13)
                Case "fourteen"
                    subUpdateVoiceNumber(14)
                Case "fifteen"
                    subUpdateVoiceNumber(15)
                Case "sixteen"
                    subUpdateVoiceNumber(16)
                Case "seventeen"
                    subUpdateVoiceNumber(17)
                Case "eighteen"
                    subUpdateVoiceNumber(18)
                Case "nineteen"
                    subUpdateVoiceNumber(19)
                Case "teen"
                    ' Forces adding mode, so "six", "teen" gives 6 + 10 = 16 and the trailing "6"
                    ' is replaced by "16". The flag is then cleared so that a following digit
                    ' shifts in.
                    boolLastDigitWasDecade = True
                    subUpdateVoiceNumber(10)
                    boolLastDigitWasDecade = False
                Case "twenty"
                    subUpdateVoiceNumber(20)
                Case "thirty"
                    subUpdateVoiceNumber(30)
                Case "forty"
                    subUpdateVoiceNumber(40)
                Case "fifty"
                    subUpdateVoiceNumber(50)
                Case "sixty"
                    subUpdateVoiceNumber(60)
                Case "seventy"
                    subUpdateVoiceNumber(70)
                Case "eighty"
                    subUpdateVoiceNumber(80)
                Case "ninety"
                    subUpdateVoiceNumber(90)
                Case "hundred"
                    subUpdateVoiceNumber(100)
                Case "thousand"
                    subUpdateVoiceNumber(1000)
                Case "million"
                    subUpdateVoiceNumber(1000000)
            End Select
        End If
    End Sub

    Public Sub subUpdateVoiceNumber(ByVal intNumber As Integer)
        ' Drops as many trailing characters as the current number has digits (ftnDigitsToTrim
        ' gives 2 for 25), when the command ends in it, before the rebuilt number is appended.
        Dim boolTrim As Boolean = strVoiceCommand.EndsWith(CStr(intVoiceNumber))
        ' Both the trim test and the digit count use the number before this update.
        Dim intDigitsToTrim As Integer = CInt(ftnDigitsToTrim)
        ' A digit after a decade is added ("twenty", "five": 20 + 5 = 25). Otherwise it is shifted
        ' in ("one", "two": 1 × 10 + 2 = 12). A decade after a digit shifts two places ("three",
        ' "twenty": 3 × 100 + 20 = 320).
        If intNumber < 10 Then
            If boolLastDigitWasDecade Then
                intVoiceNumber = CShort(intVoiceNumber + intNumber)
            Else
                intVoiceNumber = CShort(intVoiceNumber * 10 + intNumber)
            End If
        ElseIf intNumber < 100 Then
            If boolLastDigitWasDecade Then
                intVoiceNumber = CShort(intVoiceNumber + intNumber)
            Else
                intVoiceNumber = CShort(intVoiceNumber * 100 + intNumber)
            End If
        ElseIf intNumber = 100 Then
            intVoiceNumber = CShort(intVoiceNumber * 100)
        ElseIf intNumber = 1000 Then
            intVoiceNumber = CShort(intVoiceNumber * 1000)
        ElseIf intNumber = 1000000 Then
            intVoiceNumber = CShort(intVoiceNumber * 1000000)
        End If
        If boolTrim Then subRemoveNumberFrom_strVoiceCommand(intDigitsToTrim)

        intLastDigit = intNumber
        ' Marks nonzero multiples of ten, which include 100, 1000 and 1000000.
        boolLastDigitWasDecade = (Int(intNumber / 10) * 10 = intNumber And intNumber <> 0)
        strVoiceCommand &= CStr(intVoiceNumber)
    End Sub

    ''' <summary>
    ''' Returns the decimal digit count of intVoiceNumber. A Short has at most five digits. There is
    ''' no declared return type, so the caller converts the result with CInt.
    ''' </summary>
    Public Function ftnDigitsToTrim()
        'clip just enough digits to rebuild intVoiceNumber

        If intVoiceNumber < 10 Then
            ftnDigitsToTrim = 1
        ElseIf intVoiceNumber < 100 Then
            ftnDigitsToTrim = 2
        ElseIf intVoiceNumber < 1000 Then
            ftnDigitsToTrim = 3
        ElseIf intVoiceNumber < 10000 Then
            ftnDigitsToTrim = 4
        ElseIf intVoiceNumber < 100000 Then
            ftnDigitsToTrim = 5
        ElseIf intVoiceNumber < 1000000 Then
            ftnDigitsToTrim = 6
        Else
            ftnDigitsToTrim = 0
        End If
    End Function
    Public Sub subRemoveNumberFrom_strVoiceCommand(ByVal intDigitsToRemove As Integer)

        Dim intLength As Integer = strVoiceCommand.Length
        ' Cuts the last n characters. This is called only after the string was checked to end with
        ' the number's text, so the length is never smaller than n.
        strVoiceCommand = strVoiceCommand.Remove(intLength - intDigitsToRemove)

    End Sub
    Public Sub subVoiceError()

        ' Leaves "" rather than " ", so the status copy in the handler also becomes empty. The
        ' command stays dead until the wake word is heard again.
        strVoiceCommand = ""
        intVoiceNumber = 0
        boolLastDigitWasDecade = False
        ' Two beeps signal an error, three signal a timeout and one signals the wake word.
        timeOut = Now().AddMonths(1) 'stop Timeout timer to prevent unwanted events
        If boolMute = False Then Beep()  'beep to indicate error
        If boolMute = False Then Beep()  'beep to indicate error
    End Sub

    Public Sub subTextToSpeech(ByVal strText As String)

        On Error Resume Next
        ' A new synthesizer is made for each call and disposed afterwards. Speak is synchronous,
        ' so the caller waits until the text has been spoken.
        Dim speechSynthesizer As New SpeechSynthesizer()
        speechSynthesizer.SetOutputToDefaultAudioDevice()
        speechSynthesizer.Volume = 100
        speechSynthesizer.Speak(strText)
        speechSynthesizer.Dispose()
    End Sub

End Module
End Namespace
