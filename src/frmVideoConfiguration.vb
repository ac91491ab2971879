' A settings form that edits camera, localization and helper-program settings held in shared
' variables. Each menu handler prompts for a value or toggles a check mark, writes the shared
' variable and sets boolSettingsChanged. It then calls subConfigureMenu to rebuild the captions
' and the offset spinner from those variables, and reopens the relevant dropdown so editing can
' continue. OK keeps the edits as already written. Cancel reloads the settings through the main
' form's load-settings handler while preserving the robot pose. Most handlers log exceptions to
' frmDebug instead of letting them escape.
Namespace TorreRio
Public Class frmVideoConfiguration
 
    ''' <summary>
    ''' Shows the form first, then fills the menu captions from the current shared values.
    ''' </summary>
    Private Sub frmVideoConfigure_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Visible = True
            subConfigureMenu()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in frmVideoConfigure_Load :  " & ex.ToString)
        End Try
    End Sub

    Private Sub me_exit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        Me.Visible = False
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            ' Nothing is saved or restored here, because every edit has already gone straight into
            ' the shared variables.
            Me.Visible = False
            strStatusDriving = ""
            Me.Close()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in OK_Button_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

            ' The pose is copied before the reload and put back afterwards. Whatever the reload
            ' does to tbpBotPose, the pose in effect before Cancel survives while the other
            ' settings revert.
            Dim OldPose As typeBotPose
            OldPose = tbpBotPose
            frmTorreRioTop.mnuLoadSettings_Click(sender, e)
            tbpBotPose = OldPose

            strStatusDriving = ""
            Me.Close()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in Cancel_Button_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuResolution_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResolution.Click
        Try
            Dim strResolution As String
            Dim arrResolution() As String
            strResolution = InputBox("Enter Camera Resolution in the form 640, 480", "Camera Resolution", Str$(ticCameraResolution.X) & ", " & Str$(ticCameraResolution.Y))
            ' Padding guarantees arrResolution(1) exists when only one number is typed: "800"
            ' becomes "800 , 640, 480", giving X=800 and Y=640. A normal entry "1024, 768" still
            ' yields 1024 and 768 from the first two fields.
            strResolution = strResolution & " , 640, 480" 'work around for strange bug....... 

            arrResolution = strResolution.Split(","c)
            ' Convert.ToInt16 tolerates the surrounding spaces that Str$ and the split leave. A
            ' cancelled box gives " " as the first field, which throws, so the catch logs it and
            ' neither the flag nor the captions are updated. Values above 32767 also throw.
            ticCameraResolution.X = Convert.ToInt16(arrResolution(0))
            ticCameraResolution.Y = Convert.ToInt16(arrResolution(1))
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuResolution_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuFOV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFOV.Click
        Try
            Dim strFOV As String
            strFOV = InputBox("Enter Camera Horizontal Field Of View ", "Camera FOV", Str$(sngCameraFOV))
            ' Empty or non-numeric input leaves the FOV unchanged, but boolSettingsChanged is
            ' still set.
            If strFOV <> "" And IsNumeric(strFOV) Then sngCameraFOV = Convert.ToSingle(strFOV)
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuFOV_Click :  " & ex.ToString)
        End Try
    End Sub


    Private Sub mnuVisualLocalizationTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuVisualLocalizationTime.Click
        Try
            Dim strLocalizationTime As String
            strLocalizationTime = InputBox("Enter the time (in seconds) the robot will look for Land Marks (Longer gives better accuracy) ", "Localization Time", Str$(sngLocalizationTime))
            If strLocalizationTime <> "" And IsNumeric(strLocalizationTime) Then sngLocalizationTime = Convert.ToSingle(strLocalizationTime)
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuMisc.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuVisualLocalizationTime_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuEnableRCC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEnableRCC.Click
        Try
            ' The check mark is flipped in code and then copied into boolEnableRcc, so the menu
            ' state is the source of the new value.
            mnuEnableRCC.Checked() = Not (mnuEnableRCC.Checked())
            boolEnableRcc = mnuEnableRCC.Checked()
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuMisc.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuEnableRCC_Click :  " & ex.ToString)
        End Try
    End Sub 'mnuEnableRCC_Click

    Private Sub mnuEnableGotAGlyph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEnableGotAGlyph.Click
        Try
            mnuEnableGotAGlyph.Checked() = Not (mnuEnableGotAGlyph.Checked())
            boolEnableGotAGlyph = mnuEnableGotAGlyph.Checked()
            boolSettingsChanged = True
            ' Launches the helper from a GotAGlyph folder under the current directory only when
            ' enabling and no process of that name exists. This keeps a second instance from
            ' starting.
            If boolEnableGotAGlyph And ProcessesRunning("GotAGlyph") = 0 Then
                Process.Start(Environment.CurrentDirectory & "\GotAGlyph\GotAGlyph.exe", "")
            End If
            Me.mnuMisc.ShowDropDown()
            ' Runs on both enabling and disabling. Unlike the other handlers, this one does not
            ' call subConfigureMenu.
            Call ftnGotAGlyph_Communicate("glyph", ">", 500)

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuEnableGotAGlyph_Click :  " & ex.ToString)
        End Try
    End Sub 'mnuEnableGotAGlyph_Click

    ''' <summary>
    ''' Also wired to the three top-level menu clicks, so opening any of them refreshes the captions
    ''' from the shared variables.
    ''' </summary>
    Private Sub subConfigureMenu() Handles mnuCamera.Click, mnuLandmarks.Click, mnuMisc.Click
        Try
            mnuEnableRCC.Checked = boolEnableRcc
            mnuEnableGotAGlyph.Checked = boolEnableGotAGlyph
            mnuResolution.Text = "Camera Resolution       (" & ticCameraResolution.X & ", " & ticCameraResolution.Y & ")"
            mnuFOV.Text = "Camera FOV                 (" & (sngCameraFOV) & ")"
            ' Assigning Value raises updnOffsetX_ValueChanged, but that handler ignores changes
            ' unless the spinner has focus. A value outside the spinner's Minimum–Maximum range
            ' throws, and the remaining captions are skipped.
            updnOffsetX.Value = CDec(sngCameraOffset)
            mnuVisualLocalizationTime.Text = "Visual Localization Time  (" & (sngLocalizationTime) & ")"
            updnOffsetX.Value = CDec(sngCameraOffset)
            mnuCameraOffsetDegrees.Text = "Camera Offset Degrees   (" & (sngCameraOffsetDegrees) & ")"
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subConfigureMenu :  " & ex.ToString)
        End Try
    End Sub ' subConfigureMenu()

    Private Sub mnuCamera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCamera.Click
        Try
            mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuCamera_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuMisc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMisc.Click
        Try
            mnuMisc.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuMisc_Click :  " & ex.ToString)
        End Try
    End Sub

    
    Private Sub mnuLandmarks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLandmarks.Click
        Try
            ' Toggles the landmark editor's visibility and records the result in boolViewLM.
            frmLandMarkEdit.Visible = Not (frmLandMarkEdit.Visible)
            boolViewLM = frmLandMarkEdit.Visible
            frmLandMarkEdit.Focus()
            mnuLandmarks.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuLandmarks_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnOffsetX_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnOffsetX.ValueChanged
        Try
            ' The focus test separates user edits from the programmatic Value assignments in
            ' subConfigureMenu. Without it, a refresh would mark the settings as changed and
            ' re-enter subConfigureMenu.
            If updnOffsetX.Focused Then
                sngCameraOffset = Convert.ToSingle(updnOffsetX.Value)
                boolSettingsChanged = True
                subConfigureMenu()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in updnOffsetX_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
 
    Public Function ProcessesRunning(ByVal ProcessName As String) As Integer
        Try
            ' GetUpperBound(0)+1 equals the array length: no matches gives -1+1 = 0, and two
            ' instances give 1+1 = 2. Any exception is reported as 0, which lets the caller start
            ' the process.
            ProcessesRunning = Process.GetProcessesByName(ProcessName).GetUpperBound(0) + 1
        Catch ex As Exception
            ProcessesRunning = 0
        End Try
    End Function

    Private Sub mnuCameraOffsetDegrees_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCameraOffsetDegrees.Click
        Try
            Dim strOffset As String
            strOffset = InputBox("Enter Camera Offset in degreesw ", "Camera Offset", Str$(sngCameraOffsetDegrees))
            ' Follows the same pattern as the FOV prompt: only non-empty numeric input replaces
            ' the value, then the captions are refreshed and the Camera dropdown reopens.
            If strOffset <> "" And IsNumeric(strOffset) Then sngCameraOffsetDegrees = Convert.ToSingle(strOffset)
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuCameraOffsetDegrees_Click :  " & ex.ToString)
        End Try
    End Sub 
End Class
End Namespace
