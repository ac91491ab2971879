' Menu click handlers for this partial form let the user edit robot settings, switch features on
' and off, and start background jobs. Most handlers change a shared setting or flag, set
' boolSettingsChanged, call subConfigureMenu to refresh the menus, and then reopen the drop-downs
' so the user stays where they were. Localization and docking run on new Thread objects, and the
' localize handler then polls boolLocalizationInProgress until it clears or a deadline passes.
' Errors are either ignored with On Error Resume Next or written through frmDebug.subWriteLogs.
Imports System.Threading
Namespace TorreRio
Partial Public Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

#Region "Configure Tab"
    Private Sub mnuAngularAcceleration_Click(sender As Object, e As EventArgs) Handles mnuAngularAcceleration.Click
        On Error Resume Next

        Dim Answer As String
        ' Str puts a leading space before non-negative numbers, so the default text in the box
        ' starts with a space.
        Dim sValue As String = Str(sngBotAngularAcceleration)

        Answer = InputBox("Enter the Bot Angular Acceleration in degrees per second per second ", "AngularAcceleration", sValue)

        ' And does not short-circuit, so IsNumeric is evaluated even for empty text; a cancelled
        ' or blank box leaves the value unchanged.
        If Answer <> "" And IsNumeric(Answer) Then
            sngBotAngularAcceleration = Convert.ToSingle(Answer)
            ' Zero or negative entries become 1, so "-5" or "0" is stored as 1 and the
            ' acceleration stays positive.
            If sngBotAngularAcceleration <= 0 Then sngBotAngularAcceleration = 1
        End If

        ' The recalculation and the changed flag apply even when the input was cancelled.
        Call subRecalculateVariables()
        boolSettingsChanged = True


        Call subConfigureMenu()

        ' The parent menu is opened before the submenu, which puts the user back in the submenu
        ' they came from.
        mnuConfigure.ShowDropDown()
        mnuBotConfigure.ShowDropDown()

    End Sub

    Private Sub mnuSteeringBias_Click(sender As Object, e As EventArgs) Handles mnuSteeringBiasCorrection.Click
        Dim Answer As String

        Try
            Answer = InputBox("If the robot does not steer straight ahead then enter an offset correction" & vbCrLf & " '-ve offset' = robot will steer more left" & vbCrLf & " '+ve offset' = robot will steer more right", "SteeringBiasCorrection", Str(sngSteeringBiasOffsetCorrection))

            ' CInt rounds to the nearest even integer on ties, so "2.5" is stored as 2 and "3.7"
            ' as 4; the value stays whole even though the variable is a Single.
            If Answer <> "" And IsNumeric(Answer) Then sngSteeringBiasOffsetCorrection = CInt(Convert.ToSingle(Answer))
            ' The settings are marked as changed even if the box was cancelled.
            boolSettingsChanged = True

            Call subConfigureMenu()

            mnuConfigure.ShowDropDown()
            mnuBotConfigure.ShowDropDown()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuSteeringBias_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuViewDebug_Click(sender As Object, e As EventArgs) Handles mnuViewDebug.Click
        On Error Resume Next

        ' This handler only turns the debug view on and never turns it off.
        boolViewDebug = True
        frmDebug.Visible = boolViewDebug
        frmDebug.Focus()

    End Sub

    Private Sub mnuToolsOptions_Click(sender As Object, e As EventArgs)
        On Error Resume Next

    End Sub
    'returns the number of processes running
    Public Function ProcessesRunning(ProcessName As String) As Integer

        Try
            ' The upper bound plus one equals the array length, so when nothing matches, the empty
            ' array's bound of -1 gives 0.
            ProcessesRunning = Process.GetProcessesByName(ProcessName).GetUpperBound(0) + 1
        Catch ex As Exception
            ' Any failure in the lookup is reported as zero running processes.
            ProcessesRunning = 0
        End Try

    End Function

#End Region

#Region "Tools"

    Private Sub mnuSimulatedMovement_Click(sender As Object, e As EventArgs) Handles mnuSimulatedMovement.Click
        On Error Resume Next

        If boolSimulatedMovement = False Then
            boolSimulatedMovement = True
            mnuSimulatedMovement.Checked = True
        Else
            boolSimulatedMovement = False
            mnuSimulatedMovement.Checked = False
        End If

        boolSettingsChanged = True
        Call subConfigureMenu()
        mnuConfigure.ShowDropDown()
        mnuOptions.ShowDropDown()
    End Sub

    Private Sub mnuLocalize_Click(sender As Object, e As EventArgs) Handles mnuLocalize.Click
        Try
            boolStop = False

            ' The move timestamp is reset only when the robot is idle, so a move that is already
            ' running keeps its original start time.
            If tmiMoveInfo.boolBotIsMoving = False Then tmiMoveInfo.timeMoveCommandSent = Now

            Dim threadProgram As New Thread(AddressOf subLocalizeTop)
            threadProgram.Start()

            Dim dateTimeWaitStartForFactDistance As Date
            Dim lngWaitBeforeFactDistance_ms As Integer = 250
            ' The first 250 ms wait happens before boolLocalizationInProgress is checked for the
            ' first time.
            Call subWait_ms(lngWaitBeforeFactDistance_ms)
            ' The 3000 ms deadline starts after the first wait, so this handler blocks for up to
            ' about 3.25 s in total, checking every 25 ms.
            dateTimeWaitStartForFactDistance = Now.AddMilliseconds(3000)

            Do Until boolLocalizationInProgress = False Or Now >= dateTimeWaitStartForFactDistance
                lngWaitBeforeFactDistance_ms = 25
                Call subWait_ms(lngWaitBeforeFactDistance_ms)
            Loop

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuLocalize_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuSLAM_Click(sender As Object, e As EventArgs) Handles mnuSLAM.Click
        Try
            boolStop = False

            ' The map is opened first by calling its handler with the same sender and event args,
            ' and only then is SLAM set up.
            Call mnuOpenMap_Click(sender, e)

            boolSlam = True
            frmSlam.subSlamInit()
            frmSlam.Visible = True
            ' Particles are seeded from the current pose after the SLAM form has been initialised
            ' and shown.
            Call subInitParticles(tbpBotPose)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuSLAM_Click :  " & ex.ToString)

        End Try
    End Sub

    Private Sub mnuDock_Click(sender As Object, e As EventArgs) Handles mnuDock.Click
        On Error Resume Next

        ' Switching docking off only clears the flag; a new dock thread starts only when the flag
        ' becomes True.
        boolDock = Not boolDock

        If boolDock Then
            boolStop = False
            mnuTools.HideDropDown()
            Dim threadProgram As New Thread(AddressOf frmDock.subDock)
            threadProgram.Start()

        End If

    End Sub

    Private Sub mnuDockConfigure_Click(sender As Object, e As EventArgs) Handles mnuDockConfigure.Click
        On Error Resume Next

        frmDock.Visible = True
        frmDock.Focus()

    End Sub

    Private Sub mnuFaceRecognition_Click(sender As Object, e As EventArgs) Handles mnuFaceRecognition.Click

        Try
            boolEnableFaceRecognition = Not boolEnableFaceRecognition
            mnuFaceRecognition.Checked = boolEnableFaceRecognition

            If boolEnableFaceRecognition = True Then
                ' Turning face recognition on starts the video, but turning it off does not stop
                ' the video.
                frmVideo.subVideoStart()
            End If

            boolSettingsChanged = True
            Call subConfigureMenu()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuFaceRecognition_Click :  " & ex.ToString)
        End Try
    End Sub


    Private Sub mnuArmControl_Click(sender As Object, e As EventArgs) Handles mnuArmControl.Click

        Try
            frmArm.boolEnableArm = Not frmArm.boolEnableArm
            mnuArmControl.Checked = frmArm.boolEnableArm

            ' The menu is refreshed before the arm is loaded or exited, and again after the
            ' settings flag is set.
            Call subConfigureMenu()
            mnuTools.ShowDropDown()

            If frmArm.boolEnableArm = True Then
                Call frmArm.subArmLoad(True)
            Else

                Call frmArm.subArmExit()
            End If

            boolSettingsChanged = True
            Call subConfigureMenu()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuArmControl_Click :  " & ex.ToString)
        End Try
    End Sub


    Private Sub mnuVideo_Click(sender As Object, e As EventArgs) Handles mnuVideo.Click

        Try
            boolEnableVideo = Not boolEnableVideo
            mnuVideo.Checked = boolEnableVideo

            If boolEnableVideo = True Then
                frmVideo.subVideoStart()
            Else
                Call frmVideo.exitToolStripMenuItem_Click()
            End If

            boolSettingsChanged = True
            Call subConfigureMenu()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuVideo_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuMute_Click(sender As Object, e As EventArgs) Handles mnuMute.Click
        On Error Resume Next

        boolMute = Not boolMute
        mnuMute.Checked = boolMute

        If boolMute Then

            ' "clear" is sent before each speak command.
            Call ftnSendCommand("clear")
            Call ftnSendCommand("speak off")

        Else
            Call ftnSendCommand("clear")
            Call ftnSendCommand("speak on")
        End If

        Call subConfigureMenu()

        mnuConfigure.ShowDropDown()
        mnuOptions.ShowDropDown()

    End Sub

    Private Sub mnuApiPassword_Click(sender As Object, e As EventArgs) Handles mnuApiPassword.Click

        Try
            Dim Answer As String = InputBox("Enter the Password ", " Password", strApiPassword)
            ' A blank answer keeps the old password, so this box cannot set the password to empty.
            If Answer <> "" Then
                strApiPassword = Answer
                boolSettingsChanged = True
            End If

            Call subConfigureMenu()

            ' Unlike the other handlers, this one closes the Configure menu instead of reopening
            ' it.
            mnuConfigure.HideDropDown()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuApiPassword_Click :  " & ex.ToString)

        End Try

    End Sub

    Private Sub mnuBotPose_Click(sender As Object, e As EventArgs) Handles mnuBotPose.Click
        On Error Resume Next

        frmPose.Visible = True
        frmPose.Focus()

    End Sub
    Private Sub mnuLogFileEnable_Click(sender As Object, e As EventArgs) Handles mnuLogFileEnable.Click

        On Error Resume Next

        ' The menu check state is toggled first, and the log flag copies it, so the two always
        ' match after a click.
        mnuLogFileEnable.Checked = Not mnuLogFileEnable.Checked
        boolLogFileEnable = mnuLogFileEnable.Checked
        boolSettingsChanged = True

        Call subConfigureMenu()

        mnuConfigure.ShowDropDown()
        mnuOptions.ShowDropDown()


    End Sub

#End Region
End Class
End Namespace
