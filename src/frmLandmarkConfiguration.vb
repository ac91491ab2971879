' Edits camera and localization settings that live in shared variables: video device, resolution,
' field of view, camera offsets, localization time and the RCC flag. On load it lists the
' DirectShow video devices and their resolutions, selects the stored device, starts capture
' through frmVideo and fills the menu captions. Each edit handler writes a shared value, sets
' boolSettingsChanged and calls subConfigureMenu so the captions match the stored values. OK
' leaves the edits in place. Cancel reloads the saved settings through the main form's
' load-settings handler but keeps the robot pose.
Namespace TorreRio
Public Class frmLandmarkConfiguration
    ''' <summary>
    ''' The device list must be filled before SelectedIndex is set, or the index has no item to
    ''' point at. The capture is started before the captions are built. Any exception is logged, and
    ''' the steps after the failing one are skipped.
    ''' </summary>
    Public Sub frmVideoConfigure_Load() Handles MyBase.Load
        Try
            Me.Visible = True
            subPopulateCameraList()
            mnuVidSelectComboBox.SelectedIndex = intVideoSource
            frmVideo.subInitializeCapture()
            subConfigureMenu()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in frmVideoConfigure_Load :  " & ex.ToString)
        End Try
    End Sub
    Private Sub me_exit(sender As Object, e As EventArgs) Handles Me.FormClosed
        Me.Visible = False
    End Sub
    ''' <summary>
    ''' The settings were already written to the shared variables as each item was edited, so OK
    ''' only clears the driving status and closes the form.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Try
            Me.Visible = False
            strStatusDriving = ""
            Me.Close()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in OK_Button_Click :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Edits are discarded by reloading the stored settings through the main form's handler. The
    ''' pose is copied before that call and put back after it.
    ''' </summary>
    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Try
            Me.DialogResult = DialogResult.Cancel
            Dim tbpBP As typeBotPose = tbpBotPose   'dont let a cancel change the back location.
            frmTorreRioTop.mnuLoadSettings_Click(sender, e)
            tbpBotPose = tbpBP
            strStatusDriving = ""
            Me.Close()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in Cancel_Button_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuFOV_Click(sender As Object, e As EventArgs) Handles mnuFOV.Click
        Try
            Dim strNewFOV As String
            ' sngCameraFOV holds the horizontal value, and the diagonal shown to the user is
            ' h*sqrt(X²+Y²)/X. For example, at 640x480 with h = 60, the vertical is 45 and the
            ' diagonal is 75.
            Dim sngcurFOV As Single = Math.Sqrt((sngCameraFOV ^ 2) + (sngCameraFOV * ticCameraResolution.Y / ticCameraResolution.X) ^ 2)
            strNewFOV = InputBox("Enter Camera Diagonal Field Of View ", "Camera FOV", Str(sngcurFOV))
            ' A cancelled InputBox returns an empty string, so the stored value is kept. The
            ' settings-changed flag below is still set either way.
            If strNewFOV <> "" And IsNumeric(strNewFOV) Then
                ' This converts the entered diagonal back to horizontal: 75 * 640 /
                ' sqrt(640²+480²) = 75 * 640 / 800 = 60.
                sngCameraFOV = Convert.ToSingle(strNewFOV) * ticCameraResolution.X / Math.Sqrt((ticCameraResolution.X ^ 2) + (ticCameraResolution.Y ^ 2))
            End If
            boolSettingsChanged = True
            subConfigureMenu()
            ' The drop-down is reopened so the user stays in the menu after the InputBox closes.
            Me.mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuFOV_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuVisualLocalizationTime_Click(sender As Object, e As EventArgs) Handles mnuVisualLocalizationTime.Click
        Try
            Dim strNewLT As String
            strNewLT = InputBox("Enter the time (in seconds) the robot will look for Land Marks (Longer gives better accuracy) ", "Localization Time", Str(sngLocalizationTime))
            If strNewLT <> "" And IsNumeric(strNewLT) Then
                sngLocalizationTime = Convert.ToSingle(strNewLT)
            End If
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuMisc.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuVisualLocalizationTime_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuEnableRCC_Click(sender As Object, e As EventArgs) Handles mnuEnableRCC.Click
        Try
            ' The check mark is the source of truth here. It is flipped first and then copied into
            ' the shared flag before ftnStartRcc is called.
            mnuEnableRCC.Checked = Not (mnuEnableRCC.Checked)
            boolEnableRcc = mnuEnableRCC.Checked
            boolSettingsChanged = True
            ftnStartRcc()
            subConfigureMenu()
            Me.mnuMisc.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuEnableRCC_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub subConfigureMenu() Handles mnuCamera.Click, mnuMisc.Click, mnuLandmarks.Click
        Try
            mnuEnableRCC.Checked = boolEnableRcc
            mnuVidSelectComboBox.Text = mnuVidSelectComboBox.Items(intVideoSource).ToString
            mnuResolutionSelectComboBox.Text = Str(ticCameraResolution.X) & "x" & Str(ticCameraResolution.Y)
            ' The stored horizontal FOV is shown as the diagonal, rounded to one decimal place.
            mnuFOV.Text = "Camera FOV                 (" & FormatNumber(sngCameraFOV * Math.Sqrt((ticCameraResolution.X ^ 2) + (ticCameraResolution.Y ^ 2)) / ticCameraResolution.X, 1) & ")"
            ' Assigning Value raises ValueChanged, but that handler acts only while the control
            ' has focus, so this write does not loop back.
            updnOffsetX.Value = sngCameraOffset
            mnuVisualLocalizationTime.Text = "Visual Localization Time  (" & sngLocalizationTime & ")"
            updnOffsetX.Value = sngCameraOffset
            mnuCameraOffsetDegrees.Text = "Camera Offset Degrees   (" & sngCameraOffsetDegrees & ")"
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subConfigureMenu :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuCamera_Click(sender As Object, e As EventArgs) Handles mnuCamera.Click
        Try
            mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuCamera_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuMisc_Click(sender As Object, e As EventArgs) Handles mnuMisc.Click
        Try
            mnuMisc.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuMisc_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuLandmarks_Click(sender As Object, e As EventArgs) Handles mnuLandmarks.Click
        Try
            ' The landmark editor is toggled, and boolViewLM mirrors whether it is now shown.
            frmLandMarkEdit.Visible = Not frmLandMarkEdit.Visible
            boolViewLM = frmLandMarkEdit.Visible
            frmLandMarkEdit.Focus()
            mnuLandmarks.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuLandmarks_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnOffsetX_ValueChanged(sender As Object, e As EventArgs) Handles updnOffsetX.ValueChanged
        Try
            ' The Focused test accepts only user edits. Programmatic writes from subConfigureMenu
            ' pass through without changing the setting.
            If updnOffsetX.Focused Then
                sngCameraOffset = updnOffsetX.Value
                boolSettingsChanged = True
                subConfigureMenu()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in updnOffsetX_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    Public Function ProcessesRunning(ByVal ProcessName As String) As Integer
        ' Returns the number of instances of ProcessName currently running
        ' in the system. ProcessName is the name of the process to test.
        Try
            ' The upper bound of the returned array plus one is its length. When no process
            ' matches, the array is empty and -1 + 1 gives 0.
            Return Process.GetProcessesByName(ProcessName).GetUpperBound(0) + 1
        Catch ex As Exception
            Return 0     ' An error occured so the process couldn't be found.
        End Try
    End Function

    Private Sub mnuCameraOffsetDegrees_Click(sender As Object, e As EventArgs) Handles mnuCameraOffsetDegrees.Click
        Try

            Dim strNewOS As String
            strNewOS = InputBox("Enter Camera Offset in degrees ", "Camera Offset", Str(sngCameraOffsetDegrees))
            If strNewOS <> "" And IsNumeric(strNewOS) Then
                sngCameraOffsetDegrees = Convert.ToSingle(strNewOS)
            End If
            boolSettingsChanged = True
            subConfigureMenu()
            Me.mnuCamera.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuCameraOffsetDegrees_Click :  " & ex.ToString)
        End Try
    End Sub

    'Camera configuration

    Private Sub mnuVidSelectComboBox_Click(sender As Object, e As EventArgs) Handles mnuVidSelectComboBox.Click
        Try
            mnuVidSelectComboBox.Items.Clear()
            subPopulateCameraList()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuVidSelectComboBox_Click :  " & ex.ToString)
        End Try
    End Sub
    Private Sub VidSelectComboBox1_Change(sender As Object, e As EventArgs) Handles mnuVidSelectComboBox.TextChanged
        Try
            ' The handler proceeds only for a focused, real selection while video or face
            ' recognition is enabled. Setting Text below raises TextChanged again, and that call
            ' stops at the SelectedIndex test.
            If mnuVidSelectComboBox.Focused And mnuVidSelectComboBox.SelectedIndex >= 0 And (boolEnableFaceRecognition Or boolEnableVideo) Then
                intVideoSource = Val(mnuVidSelectComboBox.SelectedIndex)
                ' Rebuild the lists so the resolutions match the newly chosen device.
                subPopulateCameraList()
                ' The caption is read from the rebuilt list, whose positions still match
                ' intVideoSource.
                mnuVidSelectComboBox.Text = "Video Device : " & mnuVidSelectComboBox.Items(intVideoSource).ToString
                boolSettingsChanged = True
                ' Capture is restarted so frames come from the newly chosen device.
                frmVideo.subInitializeCapture()
                mnuCamera.HideDropDown()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in VidSelectComboBox1_Change :  " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuResolutionSelectComboBox_Click(sender As Object, e As EventArgs) Handles mnuResolutionSelectComboBox.TextChanged
        Try
            If mnuResolutionSelectComboBox.Focused Then
                ' A SelectedIndex of -1, as happens when text is typed, makes Items(-1) throw, and
                ' the Catch logs it.
                Dim SelIndex As Integer = Val(mnuResolutionSelectComboBox.SelectedIndex)
                If mnuResolutionSelectComboBox.Items(SelIndex) IsNot Nothing Then
                    ' A resolution string such as "640x480" splits into "640" and "480", which are
                    ' stored as 16-bit integers.
                    Dim sngres() As String = CType(mnuResolutionSelectComboBox.Items(SelIndex), String).Split("x")
                    ticCameraResolution.X = Convert.ToInt16(sngres(0))
                    ticCameraResolution.Y = Convert.ToInt16(sngres(1))
                    ' Capture is restarted at the new size. The FOV caption then shows a different
                    ' diagonal, because the stored horizontal value is kept while the aspect ratio
                    ' changes.
                    frmVideo.subInitializeCapture()
                    boolSettingsChanged = True
                    subConfigureMenu()
                    Me.mnuCamera.ShowDropDown()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuResolutionSelectComboBox_Click :  " & ex.ToString)
        End Try
    End Sub
    'This sub populates the lists in the GUI
    Public Sub subPopulateCameraList()
        Try
            ' The list position of each device is the index stored in intVideoSource.
            Dim CaptureDevices() As DirectShowLib.DsDevice = DirectShowLib.DsDevice.GetDevicesOfCat(DirectShowLib.FilterCategory.VideoInputDevice)
            Dim Counter As Integer = 0
            ' The load handler also runs when a caller shows the form, so the list is refilled,
            ' not added to.
            mnuVidSelectComboBox.Items.Clear()
            For Each Device As DirectShowLib.DsDevice In CaptureDevices
                ' Each item pairs the position with the device name, so ToString shows both.
                mnuVidSelectComboBox.Items.Add(New KeyValuePair(Of Integer, String)(Counter, Device.Name))
                Counter += 1
            Next

            ' The resolution list is built for the currently selected device. With no cameras, or
            ' an index past the end, this throws after the device list is filled, and the
            ' resolution list keeps its old items.
            Dim tmpResColl As List(Of String) = frmVideo.ftnGetAllAvailableResolution(CaptureDevices(intVideoSource))

            mnuResolutionSelectComboBox.Items.Clear()
            For Each strResolution As String In tmpResColl
                mnuResolutionSelectComboBox.Items.Add(strResolution)
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subPopulateCameraList :  " & ex.ToString)
        End Try
    End Sub
End Class
End Namespace
