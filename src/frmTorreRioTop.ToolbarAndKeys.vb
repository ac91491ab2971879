' Serves the main form's toolbar Open and Save buttons, the map context menu, the About item and
' arrow-key manual driving. Open and Save read the live keyboard through
' NativeMethods.GetAsyncKeyState at click time. With no modifier they hand off to the menu
' handlers. With a modifier they run test code: Open times the localization, particle, map and
' path routines or raw language operations, and Save starts a drive to a fixed destination. Each
' timed block sets tmiMoveInfo.timeMoveCommandSent to Now just before it and logs ftnElapsedTimeS
' after it. KeyDown turns arrow keys into single drive or turn commands unless manual control,
' localization or SLAM is already active.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports Microsoft.Kinect
Imports System.Math

Imports System.ComponentModel

Namespace TorreRio
Partial Public Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    Private Sub OpenToolStripButton_Click(sender As Object, e As EventArgs) Handles OpenToolStripButton.Click

        Try
            ' The modifier is read from the keyboard state, not from the click event, so Shift
            ' must be held while clicking; Left Shift is tested before either Control key, so it
            ' wins when several are held.
            If (NativeMethods.GetAsyncKeyState(Keys.LShiftKey) <> 0) Then    ' move control SHIFT KEY DOWN 
                '#####################################     timing test         #################################   
                boolStop = False
                boolSlam = False
                tmiMoveInfo.boolMoveCommandInProgress = False
                tmiMoveInfo.boolBotIsMoving = False
                subWait_ms(3000)

                ' Only this first call stores its result in tbpBotPose; the later localizer calls
                ' discard theirs, and the pose is reset before each block so every method sees the
                ' same start of (116,166), heading 183.
                tbpBotPose = ftnLocalizeTop(tbpBotPose, 0, False)
                frmDebug.subWriteLogs(" ============================================  TEST SEQUENCE START ============================================================ ")

                tbpBotPose.Location = ftnConvertToTMC(116, 166)
                tbpBotPose.LocationUncertainty = ftnConvertToTMC(13, 13)
                tbpBotPose.Orientation = 183
                tbpBotPose.OrientationUncertainty = 13
                tmiMoveInfo.timeMoveCommandSent = Now
                ftnLocalizeTop(tbpBotPose, 0, False)
                frmDebug.subWriteLogs(" ******** ftnLocalizeTop  Time = " & ftnElapsedTimeS())

                tbpBotPose.Location = ftnConvertToTMC(116, 166)
                tbpBotPose.LocationUncertainty = ftnConvertToTMC(13, 13)
                tbpBotPose.Orientation = 183
                tbpBotPose.OrientationUncertainty = 13
                tmiMoveInfo.timeMoveCommandSent = Now
                ftnLocalizeFrom2DScanTop(tbpBotPose, 0, True, 0)
                frmDebug.subWriteLogs(" ******** ftnLocalizeFrom2DScanTop (13,13,13)  Time = " & ftnElapsedTimeS)

                tbpBotPose.Location = ftnConvertToTMC(116, 166)
                tbpBotPose.LocationUncertainty = ftnConvertToTMC(13, 13)
                tbpBotPose.Orientation = 183
                tbpBotPose.OrientationUncertainty = 13
                ' The particle filter needs boolSlam set and particles seeded from the pose and
                ' its uncertainty before ftnLocalizeRBPF_Top runs.
                boolSlam = True
                subInitParticles(tbpBotPose)
                tmiMoveInfo.timeMoveCommandSent = Now
                ftnLocalizeRBPF_Top(tbpBotPose, False, 0)
                frmDebug.subWriteLogs(" ******** ftnLocalizeRBPF_Top (13,13,13) Time = " & ftnElapsedTimeS)

                ' This repeats the RBPF run with a tighter spread of 9,9 and 12 degrees, against
                ' 13,13,13 above, to compare cost.
                tbpBotPose.Location = ftnConvertToTMC(116, 166)
                tbpBotPose.LocationUncertainty = ftnConvertToTMC(9, 9)
                tbpBotPose.Orientation = 183
                tbpBotPose.OrientationUncertainty = 12
                subInitParticles(tbpBotPose)
                tmiMoveInfo.timeMoveCommandSent = Now
                ftnLocalizeRBPF_Top(tbpBotPose, False, 0)
                frmDebug.subWriteLogs(" ******** ftnLocalizeRBPF_Top  (9,9,12) Time = " & ftnElapsedTimeS)
                tmiMoveInfo.timeMoveCommandSent = Now
                For n = 1 To 100
                    subGenerateProposal()
                Next
                ' Dividing by the loop count logs a per-call average, so 2 s over 100 calls is
                ' logged as 0.02.
                frmDebug.subWriteLogs(" subGenerateProposal   Time = " & ftnElapsedTimeS() / 100)
                tmiMoveInfo.timeMoveCommandSent = Now
                subLocalizeParticles()
                frmDebug.subWriteLogs(" subLocalizeParticles  Time = " & ftnElapsedTimeS())

                tmiMoveInfo.timeMoveCommandSent = Now
                ' The index runs 0 to 31, the 32 particles named in the log; this total is logged
                ' undivided, while the next block divides by 32.
                For i = 0 To 31
                    subConvertScanToMapOccupencyOdds(i)
                Next
                frmDebug.subWriteLogs(" subConvertScanToMapOccupencyOdds 32 particles Time = " & ftnElapsedTimeS())

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 0 To 31
                    subConvertOccupencyOddsToMap(i)
                Next
                frmDebug.subWriteLogs(" subConvertOccupencyOddsToMap particles  Time = " & ftnElapsedTimeS() / 32)

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100000
                    subUpdateStartPose()
                Next
                frmDebug.subWriteLogs(" subUpdateStartPose   Time = " & ftnElapsedTimeS() / 100000)
                tmiMoveInfo.timeMoveCommandSent = Now
                subInitializeDistanceFromWallSquaredArray()
                frmDebug.subWriteLogs(" subInitializeDistanceFromWallSquaredArray   Time = " & ftnElapsedTimeS())

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 0 To 31
                    subGenerateDistanceFromWallSquaredArray(i)
                Next
                frmDebug.subWriteLogs(" subGenerateDistanceFromWallSquaredArray 32 particles  Time = " & ftnElapsedTimeS())

                tmiMoveInfo.timeMoveCommandSent = Now
                subPruneBadMaps()
                frmDebug.subWriteLogs(" subPruneBadMaps   Time = " & ftnElapsedTimeS())

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 1000
                    ' Each pass locks the map bitmap, copies one frame of bytes and must unlock it
                    ' again through subUnLockMap before the next lock.
                    Dim bmpdTemp As BitmapData = ftnLockMap()
                    Dim intSize As Integer
                    Dim rgbValuesMap() As Byte
                    Dim ptrFirstPixelMap As IntPtr = bmpdTemp.Scan0
                    ' Stride is negative for bottom-up bitmaps, so Abs gives the row size; a
                    ' 400-byte stride and 300 rows need 120,000 bytes, and ReDim to intSize - 1
                    ' gives exactly that many.
                    intSize = Abs(bmpdTemp.Stride) * intMapHeight
                    ReDim rgbValuesMap(intSize - 1)
                    Marshal.Copy(ptrFirstPixelMap, rgbValuesMap, 0, intSize)

                    subUnLockMap(bmpdTemp)
                Next
                frmDebug.subWriteLogs(" copy bmpMapData   Time = " & ftnElapsedTimeS() / 1000)

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100
                    subConvertMapToArrays(intBestParticle)
                Next
                frmDebug.subWriteLogs(" subConvertMapToArrays  Time = " & ftnElapsedTimeS() / 100)
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 1000
                    subGeneratePathMatrix()
                Next
                frmDebug.subWriteLogs(" subGeneratePathArray  Time = " & ftnElapsedTimeS() / 1000)

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100
                    ' The path costs run from the fixed map point (150,65) to the current pose
                    ' location.
                    Dim tmcTemp As typeMapCoordinate = ftnConvertToTMC(150, 65)
                    ftnGeneratePathCosts(tmcTemp, tbpBotPose.Location)
                Next
                frmDebug.subWriteLogs(" ftnFindPathToDestination Time = " & ftnElapsedTimeS() / 100)

                ' The 500 ms pause comes before the timer reset, so it is not part of the logged
                ' GUI time.
                subWait_ms(500)
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 50
                    subGuiUpdate()
                Next

                frmDebug.subWriteLogs(" subGuiUpdate   Time = " & ftnElapsedTimeS() / 50)

                ' KeyDown ignores keys while either of these flags is True, so clearing them here
                ' lets manual driving work again after the test.
                boolLocalizationInProgress = False
                boolSlam = False

                subSpeak("play phrase Beep")
                timerGUI.Enabled = True
            ElseIf (NativeMethods.GetAsyncKeyState(Keys.LControlKey) <> 0) Then
                ' Left Control only sets boolArmTest; nothing else in this handler runs.
                boolArmTest = True
            ElseIf (NativeMethods.GetAsyncKeyState(Keys.RControlKey) <> 0) Then
                ' VB array bounds are upper indexes, so with a 100 by 100 map this holds 33 x 101
                ' x 101 = 336,633 Booleans.
                Dim bolMaptest(,,) As Boolean = New Boolean(32, intMapWidth, intMapHeight) {}

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 10000
                    ' ReDim without Preserve allocates a new zeroed array on each pass, so this
                    ' loop times allocation of the whole block.
                    ReDim bolMaptest(32, intMapWidth, intMapHeight)
                Next
                frmDebug.subWriteLogs(" Redim 3   Time = " & ftnElapsedTimeS())
                Dim bolMaptest2(,) As Boolean = New Boolean(intMapWidth, intMapHeight) {}
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 10000
                    ReDim bolMaptest2(intMapWidth, intMapHeight)
                Next
                frmDebug.subWriteLogs(" Redim 2   Time = " & ftnElapsedTimeS())

                subSpeak("play phrase Beep")
                ' booltest starts False and And keeps it False, so these loops time array
                ' indexing; index (11,22,33) needs intMapWidth of at least 22 and intMapHeight of
                ' at least 33.
                Dim booltest As Boolean = False
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100000000
                    booltest = booltest And bolMaptest(11, 22, 33)
                Next
                frmDebug.subWriteLogs(" access 3   Time = " & ftnElapsedTimeS())
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100000000
                    booltest = booltest And bolMaptest2(22, 33)
                Next
                frmDebug.subWriteLogs(" access 2   Time = " & ftnElapsedTimeS())
                subSpeak("play phrase Beep")

                Dim test As Integer = 1
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100000000
                    test += 1
                Next
                frmDebug.subWriteLogs(" access 1   Time = " & ftnElapsedTimeS())
                subSpeak("play phrase Beep")

                Dim WidthMiminNum As Long = 1
                tmiMoveInfo.timeMoveCommandSent = Now
                Dim intnum As Integer = 1
                ' Each pass adds i + 2 to the total, so it goes 4, 8, 13; the second loop keeps
                ' adding to the same total, and after both loops the Long is near 1e16, well below
                ' its limit.
                For i = 1 To 100000000
                    intnum = i
                    ' The / operator always divides in Double, so intnum / i is 1.0 here and CLng
                    ' rounds the sum back to Long.
                    WidthMiminNum = CLng(intnum + intnum / i + WidthMiminNum + 1)
                Next
                frmDebug.subWriteLogs(" assign   Time = " & ftnElapsedTimeS() & "    " & WidthMiminNum)
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 100000000
                    Dim intnum0 As Integer = i
                    WidthMiminNum = CLng(intnum0 + intnum0 / i + WidthMiminNum + 1)
                Next
                frmDebug.subWriteLogs(" Dim + assign   Time = " & ftnElapsedTimeS() & "    " & WidthMiminNum)

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 10000000
                    ' 0.017453 converts degrees to radians; this version narrows the angle to
                    ' Single before the Cos and Sin calls, while the next loop passes the Double
                    ' product straight in.
                    Dim d As Single = CSng(i * 0.017453)
                    Dim cos As Single = CSng(Math.Cos(d))
                    Dim sin As Single = CSng(Math.Sin(d))
                Next
                frmDebug.subWriteLogs(" sng cos dim ori   Time = " & ftnElapsedTimeS())

                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 10000000
                    Dim cos As Single = CSng(Math.Cos(i * 0.017453))
                    Dim sin As Single = CSng(Math.Sin(i * 0.017453))
                Next
                frmDebug.subWriteLogs(" sng cos    Time = " & ftnElapsedTimeS())

                Dim intx As Integer = 1
                Dim inty As Integer = 3
                tmiMoveInfo.timeMoveCommandSent = Now
                ' inty starts at 3 and is raised before Min, so it is always i + 3 and Min returns
                ' i; the logged intx is 10,000,000.
                For i = 1 To 10000000
                    inty += 1
                    intx = Math.Min(i, inty)
                Next
                frmDebug.subWriteLogs("  Min(i, intY)    Time = " & ftnElapsedTimeS() & "   " & intx)

                ' With inty reset to 0 it equals i after each increment, so Min again yields i and
                ' the logged value matches the first loop.
                inty = 0
                tmiMoveInfo.timeMoveCommandSent = Now
                For i = 1 To 10000000
                    inty += 1
                    intx = i
                    intx = Math.Min(intx, inty)
                Next
                frmDebug.subWriteLogs("  Min(Z, intY)    Time = " & ftnElapsedTimeS() & "   " & intx)

                Dim xt As Single = 0.0

                tmiMoveInfo.timeMoveCommandSent = Now
                ' A Single counter counts exactly up to 2^24 = 16,777,216, so 10,000,000 steps
                ' land on whole numbers, though the Single sum xt loses precision as it grows.
                For i As Single = 1 To 10000000
                    xt += i * i
                Next
                frmDebug.subWriteLogs("  i * i    Time = " & ftnElapsedTimeS() & "   " & xt)
                xt = 0.0
                tmiMoveInfo.timeMoveCommandSent = Now
                For i As Single = 1 To 10000000
                    ' The ^ operator always works in Double, so each step is computed in Double
                    ' and narrowed back to Single, unlike i * i, which stays Single.
                    xt = xt + i ^ 2
                Next
                frmDebug.subWriteLogs("  i ^ 2    Time = " & ftnElapsedTimeS() & "   " & xt)

                subSpeak("play phrase Beep")
            Else
                mnuOpenMap_Click(sender, e)
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed; in the Left Shift branch a throw skips clearing
            ' boolLocalizationInProgress and boolSlam and re-enabling timerGUI.
            frmDebug.subWriteLogs(" EXCEPTION in OpenToolStripButton_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub SaveToolStripButton_Click(sender As Object, e As EventArgs) Handles SaveToolStripButton.Click

        Try
            If (NativeMethods.GetAsyncKeyState(Keys.LShiftKey) <> 0) Then    ' move control SHIFT KEY DOWN 
                ' The pose and destination are overwritten with fixed map points before driving,
                ' whatever the localizer last reported.
                tbpBotPose.Location = ftnConvertToTMC(114, 168)
                tbpBotPose.Orientation = 178
                tmcDestination = ftnConvertToTMC(128, 193)

                Dim th As Thread
                ' The drive runs on a new thread, so the click handler returns at once and the UI
                ' thread is not held for the length of the drive.
                th = New Thread(AddressOf ftnDriveToUserChosenDestination)
                th.Start()
            Else    ' no shift key ? 
                mnuSaveSettings_Click(sender, e)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in SaveToolStripButton_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles MapContextMenu.Opening
        ' The menu is made visible as it opens.
        MapContextMenu.Visible = True
    End Sub

    Private Sub mnuLocalizeContext_Click(sender As Object, e As EventArgs) Handles mnuLocalizeContext.Click

        mnuLocalize_Click(sender, e)
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        AboutBox1.Visible = True
    End Sub

    ''' <summary>
    ''' boolManualControl works as a one-command guard: it is set here and cleared only in the final
    ''' block, when boolHeroSelected is True, so otherwise it stays set after this handler returns.
    ''' </summary>
    Private Sub Form_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Send command throught input port.
        Try
            If boolManualControl = True Then
                Return
            ElseIf boolLocalizationInProgress = True Then
                Return
            ElseIf boolSlam = True Then
                Return
            Else
                boolManualControl = True
            End If
            ' Any key that passes the guard clears the docking flags, even a key that matches none
            ' of the arrow cases below.
            boolDocked = False
            boolDock = False
            Dim tbpEstPose As typeBotPose
            ' tbpEstPose starts as the current pose and each branch overwrites only the field it
            ' changes, giving the target passed to ftnBotFwd or ftnBotTurn.
            tbpEstPose = tbpBotPose
            If (e.KeyCode = Keys.Down) Then     'back
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  BACK")
                ' Backing up uses a heading offset of 180 from the current pose and the distance
                ' sngMaxTravel_i.
                tbpEstPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, sngMaxTravel_i)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpEstPose)
            End If
            If (e.KeyCode = Keys.Up) Then     'fwd
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  FWD")
                tbpEstPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, sngMaxTravel_i)
                tbpBotPose = ftnBotFwd(tbpBotPose, tbpEstPose)
            End If
            ' DOUBLE TURN OK FOR REMOTE CONTROL 
            If (e.KeyCode = Keys.Right) Then     'look right
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  TURN RIGHT")
                ' A right turn subtracts 135 degrees and a left turn adds 135, then
                ' ftnConvertTo360 is applied, so a heading of 90 becomes -45 before that call.
                tbpEstPose.Orientation = ftnConvertTo360(tbpEstPose.Orientation - 135)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpEstPose)
            End If
            If (e.KeyCode = Keys.Left) Then     'look left
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  TURN LEFT")
                tbpEstPose.Orientation = ftnConvertTo360(tbpEstPose.Orientation + 135)
                tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpEstPose)
            End If

            If boolHeroSelected = True And boolManualControl = True Then
                ' The flag is cleared only after a 500 ms wait.
                subWait_ms(500)
                boolManualControl = False
            End If

        Catch ex As Exception
            ' On an exception boolManualControl keeps its current value and the error is only
            ' logged.
            frmDebug.subWriteLogs(" EXCEPTION in Form_KeyDown :  " & ex.ToString)
        End Try


    End Sub

End Class
End Namespace
