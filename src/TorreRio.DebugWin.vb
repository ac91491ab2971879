' Shows a colour-coded running log in a debug window, appends the same text to a log file, and
' turns typed commands into robot moves or passes them on unchanged. Every logging helper ends in
' subWriteLogs. It marshals calls from other threads onto the thread of frmTorreRioTop, then feeds
' subDebugLog for the rich text box and subWriteStrToLogFile for the file. Hiding or closing the
' window clears boolViewDebug and asks frmTorreRioTop to refresh its GUI. Text whose file write
' failed is kept in strCouldntWrite and written ahead of the next successful write.
Namespace TorreRio
Public Class frmDebug

    ''' <summary>
    ''' Piles up consecutive failed writes. If "A" fails it holds "A" plus a line break; if "B" then
    ''' fails it holds both lines. A later successful "C" writes all three lines, and the field is
    ''' then emptied.
    ''' </summary>
    Dim strCouldntWrite As String = ""
    Friend WithEvents timerDebug As New System.Windows.Forms.Timer
    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each later step run even if an earlier one fails, so the flag is
    ''' still cleared and the main GUI still refreshed.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        On Error Resume Next
        Me.Visible = False
        boolViewDebug = False
        frmTorreRioTop.subGuiUpdate()
        ' Close raises FormClosing, so Exit_Click then repeats the hide-and-refresh steps.
        Me.Close()

    End Sub
    ''' <summary>
    ''' Runs on FormClosing, so the title-bar close behaves like the OK button. The close is not
    ''' cancelled.
    ''' </summary>
    Private Sub Exit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        On Error Resume Next
        Me.Visible = False
        boolViewDebug = False
        frmTorreRioTop.subGuiUpdate()

    End Sub
    ''' <summary>
    ''' Runs on every Paint, not only on resize. It keeps the log box 55 px narrower and 222 px
    ''' shorter than the form; an 800x600 form gives a 745x378 box.
    ''' </summary>
    Private Sub Got_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Paint
        On Error Resume Next
        rrtxtDebugLog.Width = Me.Width - 55
        rrtxtDebugLog.Height = Me.Height - 222

    End Sub


    Private Sub Zoom_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rrtxtDebugLog.MouseWheel
        On Error Resume Next
        If e.Delta <> 0 Then
            ' Scales by Delta/1000 of the current size. One notch up (Delta 120) on an 800-wide
            ' form adds CInt(800*120/1000) = 96, giving 896; one notch down gives 704.
            Me.Width += CInt(Me.Width * e.Delta / 1000)
            Me.Height += CInt(Me.Height * e.Delta / 1000)
            If e.Delta <= 0 Then
                ' If shrinking too much, clamp to the minimum size
                If Me.Height < 300 Then Me.Height = 300
                If Me.Width < 600 Then Me.Width = 600

            Else
                ' If expanding too much, clamp to the screen size
                If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Height = Screen.PrimaryScreen.Bounds.Height
                End If
                If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                    Me.Width = Screen.PrimaryScreen.Bounds.Width
                End If

            End If
            ' Resizes the log box at once instead of waiting for the next Paint.
            Call Got_Resize(sender, e)
            Call subDoEventsIfMainThread()
            Me.Refresh()

        End If
    End Sub
    ''' <summary>
    ''' Has no Handles clause; it forwards to Zoom_MouseWheel so another control's wheel event can
    ''' be wired to the same zoom.
    ''' </summary>
    Private Sub ComZoom_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Call Zoom_MouseWheel(sender, e)
    End Sub

    Private Sub butSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSend.Click
        On Error Resume Next
        Call subWriteLogs(Color.Green, Now() & "****** Debug Window User Generated Command :   " & Me.txtCommand.Text)
        ' Six padding tokens make sure strParams(1) to strParams(4) exist even for a one-word
        ' command; Val turns each missing number into 0.
        Dim strCommandLine As String = Me.txtCommand.Text & " 0 0 0 0 0 0"
        Dim strParams() As String
        Dim tbpXYTarget, tbpTarget As typeBotPose
        strParams = strCommandLine.Split(" "c)
        ' InStr needs " x " with spaces around it. "move x 30 y 40" splits to move, x, 30, y, 40,
        ' so strParams(2) is 30 and strParams(4) is 40.
        If InStr(Me.txtCommand.Text, "move") <> 0 And InStr(Me.txtCommand.Text, " x ") <> 0 Then
            tbpStartingPose = tbpBotPose
            strTypeOfMove = "XY"
            tbpXYTarget.Location.X = ftnLocationFromEstimatedPose(tbpStartingPose, 0, CSng(Val(strParams(2)))).X
            tbpXYTarget.Location.Y = ftnLocationFromEstimatedPose(tbpStartingPose, 90, CSng(Val(strParams(4)))).Y
            ' For the example above, atan(30/40) is about 36.87 degrees. This is added to the
            ' starting orientation before ftnConvertTo360 and CShort.
            tbpXYTarget.Orientation = CShort(ftnConvertTo360(tbpStartingPose.Orientation + Math.Atan(Val(strParams(2)) / Val(strParams(4))) * 180 / Math.PI))
            boolStop = False
            tbpBotPose = ftnExecuteMove(tbpBotPose, Me.txtCommand.Text, tbpXYTarget)
        ElseIf InStr(Me.txtCommand.Text, "move") <> 0 Then
            tbpStartingPose = tbpBotPose
            If InStr(Me.txtCommand.Text, "degrees") <> 0 Then
                strTypeOfMove = "Turn"
            Else
                strTypeOfMove = "Fwd"
            End If
            ' Starts from the current pose, so the field not set below keeps its present value.
            tbpTarget = tbpBotPose
            If InStr(Me.txtCommand.Text, "degrees") <> 0 Then
                tbpTarget.Orientation = CShort(ftnConvertTo360(tbpStartingPose.Orientation + Val(strParams(1))))
            Else
                tbpTarget.Location = ftnLocationFromEstimatedPose(tbpStartingPose, 0, CSng(Val(strParams(1))))
            End If
            boolStop = False
            tbpBotPose = ftnExecuteMove(tbpBotPose, Me.txtCommand.Text, tbpTarget)
        Else
            ' Commands without "move" go to ftnSendCommand as typed.
            Call ftnSendCommand(Me.txtCommand.Text)
        End If
    End Sub
    Private Sub frmDebug_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call frmTorreRioTop.subGuiUpdate()
    End Sub
    ''' <summary>
    ''' Writes a block to the file only, never to the window: the driving sequence number and time,
    ''' the current pose with uncertainties, the command, and the target.
    ''' </summary>
    Sub subWriteMoveStartLogFile(ByVal strCommand As String, ByVal tbpTargetPose As typeBotPose)
        Dim strHeading As String
        Try
            ' A worker thread (the drive) passes this check with its own copy of frmTorreRioTop, so
            ' events are pumped only on the window's thread. This writes to the file only and not to
            ' the window.
            If Not frmTorreRioTop.InvokeRequired And boolLogFileEnable Then
                ' Six blank lines separate one move's block from the previous one in the file.
                strHeading = vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf
                strHeading = strHeading & "===========  " & intDrivingSequenceNumber & " - " & Now() & "  =================================================" & vbCrLf
                ' Int truncates orientation and its uncertainty, so 89.9 is written as 89.
                strHeading &= "Bot Pose = " & tbpBotPose.Location.X & " " & tbpBotPose.Location.Y & _
                       "  +/- " & tbpBotPose.LocationUncertainty.X & " " & tbpBotPose.LocationUncertainty.Y & " " & _
                       "      at " & Int(tbpBotPose.Orientation) & "  +/- " & Int(tbpBotPose.OrientationUncertainty) & _
                       " degrees" & vbCrLf
                strHeading &= "Driving Command =  " & strCommand & vbCrLf & vbCrLf
                strHeading &= "Target = " & tbpTargetPose.Location.X & ", " & tbpTargetPose.Location.Y & _
                   " at " & tbpTargetPose.Orientation & " degrees." & vbCrLf
                subWriteStrToLogFile(strHeading)
                Call subDoEventsIfMainThread()
            End If
        Catch exc As Exception
            Call subWriteLogs(Color.Green, " EXCEPTION in subWriteMoveStartLogFile")
        End Try
    End Sub
    Sub subWriteStrToLogFile(ByVal strToWrite As String)
        Try
            If Not frmTorreRioTop.InvokeRequired And boolLogFileEnable Then

                ' Held text from earlier failed writes goes first, keeping the file in order.
                strToWrite = strCouldntWrite & strToWrite
                ' Appends to TorreRio_Log.txt in the application folder and adds a line break.
                My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath() & "\TorreRio_Log.txt", strToWrite & vbCrLf, True)
                Call subDoEventsIfMainThread()
                strCouldntWrite = ""
            End If
        Catch
            ' strToWrite already includes any earlier held text, so failures accumulate rather
            ' than replace each other.
            strCouldntWrite = (strToWrite & vbCrLf)
            Call subDoEventsIfMainThread()
        End Try
    End Sub
    Sub subDebugLog(ByVal colFont As Color, ByVal strtext As String)
        Try
            ' Skipped when the window is hidden; the file write in subWriteLogs still happens.
            If Not frmTorreRioTop.InvokeRequired AndAlso Me.Visible Then

                Dim i As Integer
                If InStr(strtext, vbCrLf) Then
                    ' Removes CRLF pairs so each call shows as one line in the box.
                    strtext = strtext.Replace(vbCrLf, "")
                End If
                rrtxtDebugLog.AppendText(strtext)
                Dim textBoxEnd As Integer = rrtxtDebugLog.TextLength
                i = rrtxtDebugLog.Text.LastIndexOf(rrtxtDebugLog.Text)
                Dim textBoxStart As Integer = rrtxtDebugLog.TextLength - strtext.Length
                ' Selects the text just appended, searching from its start offset to the end of
                ' the box, so the SelectionColor below applies to it.
                rrtxtDebugLog.Find(strtext, textBoxStart, textBoxEnd, RichTextBoxFinds.WholeWord)
                rrtxtDebugLog.SelectionColor = colFont
                rrtxtDebugLog.BackColor = Color.White
                rrtxtDebugLog.AppendText(vbCrLf)
                ' Moving the caret to the end lets ScrollToCaret keep the newest line in view.
                rrtxtDebugLog.SelectionStart = rrtxtDebugLog.TextLength
                rrtxtDebugLog.ScrollToCaret()
                Me.Refresh()
                ' Pumps messages so the box repaints while long loops run on the window's thread.
                Application.DoEvents()
            End If
        Catch exc As Exception
            Call subWriteLogs(Color.Green, " EXCEPTION in subDebugLog")
        End Try
    End Sub

    ''' <summary>
    ''' Matches the two-argument subWriteLogs so Invoke can call it with the packed arguments.
    ''' </summary>
    Delegate Sub DelegateWriteLogs(ByVal colFont As Color, ByVal strtext As String)
    Sub subWriteLogs(ByVal colFont As Color, ByVal strtext As String)

        Try
            ' Calls from other threads are marshalled to the thread of frmTorreRioTop with a
            ' blocking Invoke, and then take the Else branch.
            If frmTorreRioTop.InvokeRequired Then
                Dim d As New DelegateWriteLogs(AddressOf Me.subWriteLogs)
                frmTorreRioTop.Invoke(d, New Object() {colFont, strtext})
            Else
                ' When file logging is off, nothing is shown in the window either.
                If boolLogFileEnable Then
                    subDebugLog(colFont, strtext)
                    subWriteStrToLogFile(strtext)
                End If
            End If
        Catch exc As Exception
            Call subWriteLogs(Color.Green, " EXCEPTION in subWriteLogs")
        End Try

    End Sub
    ''' <summary>
    ''' Logs in black.
    ''' </summary>
    Sub subWriteLogs(ByVal strtext As String)
        subWriteLogs(Color.Black, strtext)
    End Sub
    ''' <summary>
    ''' Writes a banner closing a drive, with the elapsed time since timeDrivingStarted and the
    ''' collision count.
    ''' </summary>
    Sub subWriteFinishedMessage()
        Try

            Call subWriteLogs(Color.Black, "  ===============================================================================================  ")
            Call subWriteLogs(Color.Black, "    ")
            Call subWriteLogs(Color.Black, "    ")

            Call subWriteLogs(Color.Black, Now() & "  : " & intDrivingSequenceNumber & _
                               "    -----------------------------  Finished Driving.  ------------------------- ")
            Me.subWriteLogs(Color.Black, "                          Elapsed Time = " & _
                                 (Now().Subtract(timeDrivingStarted)).ToString & "    // Collisions = " & intCollisions)
            Call subWriteLogs(Color.Black, "    ")
            Call subWriteLogs(Color.Black, "    ")
            Call subWriteLogs(Color.Black, "  ===============================================================================================  ")
        Catch exc As Exception
            Call subWriteLogs(Color.Green, " EXCEPTION in subWriteFinishedMessage")
        End Try

    End Sub
    Sub subWritePoseIfVerbose(ByVal strIdentify As String, ByVal tbpWritePose As typeBotPose)
        ' Pose lines appear only when boolVerboseLogFile is set.
        If boolVerboseLogFile Then Call WritePose(strIdentify, tbpWritePose)
    End Sub

    Sub WritePose(ByVal strIdentify As String, ByVal tbpWritePose As typeBotPose)

        Try
            ' Unlike subWriteLogs, this drops calls from other threads instead of marshalling
            ' them.
            If Not frmTorreRioTop.InvokeRequired Then
                Me.subWriteLogs(Color.Green, " ****** " & strIdentify & " = " & tbpWritePose.Location.X & _
                                ", " & tbpWritePose.Location.Y & " +/- " & tbpWritePose.LocationUncertainty.X & _
                                ", " & tbpWritePose.LocationUncertainty.Y & " at " & tbpWritePose.Orientation & _
                                " +/- " & tbpWritePose.OrientationUncertainty & " degrees")
            End If
        Catch exc As Exception
            Call subWriteLogs(Color.Green, " EXCEPTION in WritePose")
        End Try
    End Sub

    Sub subWriteShortPose(ByVal strIdentify As String, ByVal tbpWritePose As typeBotPose)
        ' Short form without uncertainties, logged in black.
        subWriteLogs(strIdentify & " = " & tbpWritePose.Location.X & ", " & tbpWritePose.Location.Y & " at " & tbpWritePose.Orientation)
    End Sub

    Sub subWriteCoordinate(ByVal strIdentify As String, ByVal tmcWriteCoordinate As typeMapCoordinate)
        subWriteLogs(strIdentify & " = " & tmcWriteCoordinate.X & ", " & tmcWriteCoordinate.Y)
    End Sub
End Class
End Namespace
