' Lets the user adjust the Kinect scan settings (offset, range calibration, depth-curve
' adjustment, elevation, beam count) by reading and writing shared globals, and sets
' boolSettingsChanged on each accepted change. Load copies the globals into the controls. The
' ValueChanged and Scroll handlers write them back and recompute coefficients. Continuous mode
' polls the range finder until it is stopped. Cancel reloads the saved settings, and OK recomputes
' beam angles and coefficients. Every handler uses On Error Resume Next, so a failing statement is
' skipped rather than aborting the handler.
Option Explicit On
Option Strict On

Namespace TorreRio
Public Class classScanner

    Private Sub frmKinectConfigure_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        On Error Resume Next

        Me.Visible = True
        Me.updnOffsetX.Value = tmcScanVectorOffset.X
        Me.updnOffsetY.Value = tmcScanVectorOffset.Y
        ' The slider holds hundredths: a calibration of 1.25 shows as 125, and the Scroll handler
        ' divides by 100 to reverse it.
        Me.sliderKinectRangeCalibrate.Value = CInt(sngKinectCalibrate * 100.0!)
        ' The curve adjustment is shifted by 1 so negative values fit the slider: -0.3 becomes 70,
        ' and the Scroll handler computes 70/100 - 1 = -0.3.
        Me.sliderKinectDepthCurveAdjust.Value = CInt((sngKinectCurveAdjust + 1.0!) * 100.0!)
        Me.chkContinuous.Checked = False

    End Sub

    Private Sub updnOffsetX_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles updnOffsetX.ValueChanged
        On Error Resume Next

        ' The ContainsFocus check lets only user edits through, so the value assignments in Load
        ' neither overwrite the offset nor flag the settings as changed.
        If Me.updnOffsetX.ContainsFocus Then
            tmcScanVectorOffset.X = CShort(Me.updnOffsetX.Value)
            boolSettingsChanged = True
        End If
    End Sub
    Private Sub updnOffsetY_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles updnOffsetY.ValueChanged
        On Error Resume Next

        If Me.updnOffsetY.ContainsFocus Then
            tmcScanVectorOffset.Y = CShort(Me.updnOffsetY.Value)
            boolSettingsChanged = True
        End If
    End Sub
    Private Sub trbRangeCalibrate_Scroll(ByVal sender As Object, ByVal e As EventArgs) Handles sliderKinectRangeCalibrate.Scroll
        On Error Resume Next

        ' Coefficients are recomputed on every scroll step, so the calibration takes effect while
        ' the slider is still being dragged.
        sngKinectCalibrate = CSng(Me.sliderKinectRangeCalibrate.Value / 100.0)
        boolSettingsChanged = True
        subCalculateKinectCoefficients()
    End Sub


    Private Sub chkContinuous_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkContinuous.Click
        On Error Resume Next

        If chkContinuous.ContainsFocus Then
            Me.Refresh()
            ' The loop runs inside the click handler. The message pump in subDoEventsIfMainThread
            ' is what lets an uncheck, a close or a shutdown be seen and end it.
            While Me.chkContinuous.Checked And Me.Visible And Not boolShutDown
                subDoEventsIfMainThread()
                ' The freshness flag is cleared before the readings are requested. The wait then
                ' gives up after 1000 ms if no fresh vectors are signalled, so a silent sensor
                ' slows each pass but does not hang it.
                boolRangeReadingsAreFresh = False
                frmRangeFinder.subGetRangerReadings()
                evntVectorsAreFresh.WaitOne(1000)
                frmTorreRioTop.subGuiUpdate()
                subDrawScanVectors(tbpBotPose, True)
            End While
            ' A form hidden mid-loop leaves the box unchecked, so the scanner loops querying
            ' ftnContinuousChecked stop as well.
            If Not Me.Visible Then Me.chkContinuous.Checked = False
            frmTorreRioTop.subGuiUpdate()
        End If
    End Sub

    Private Sub sliderKinectDepthCurveAdjust_Scroll(ByVal sender As Object, ByVal e As EventArgs) Handles sliderKinectDepthCurveAdjust.Scroll
        On Error Resume Next

        If Me.sliderKinectDepthCurveAdjust.ContainsFocus Then
            sngKinectCurveAdjust = CSng(Me.sliderKinectDepthCurveAdjust.Value / 100.0 - 1.0)
            boolSettingsChanged = True
            subCalculateKinectCoefficients()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        On Error Resume Next

        Me.DialogResult = DialogResult.Cancel
        ' The pose and landmarks are captured before the reload and restored after it. This way
        ' Cancel reverts only the settings, not the robot's position or map.
        Dim tbpSavedPose As typeBotPose = tbpBotPose
        Dim tlmSavedLandMarks(128) As typeLandMark
        tlmSavedLandMarks = tlmLandMarkArray
        Call frmTorreRioTop.mnuLoadSettings_Click(trfRangeFinders, e)
        tbpBotPose = tbpSavedPose
        tlmLandMarkArray = tlmSavedLandMarks
        strStatusDriving = ""
        Call frmTorreRioTop.subGuiUpdate()
        Me.Close()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        On Error Resume Next


        Me.Visible = False
        On Error Resume Next
        strStatusDriving = ""
        Call frmTorreRioTop.subGuiUpdate()
        ' The scanner loop's 640 beams keep the angles it was set up with (the 128-beam layout of
        ' subCalculateKinectBeamAngles would overwrite the first 128 of them).
        subCalculateScanBeamAngles()
        subCalculateKinectCoefficients()
        Me.Close()
    End Sub
    Private Sub me_exit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        On Error Resume Next
        GC.Collect()
    End Sub

    Public Sub subUpdateScannerStatusLabel(ByVal strNewText As String, ByVal colText As Color)
        On Error Resume Next

        If Me.InvokeRequired And Not boolShutDown Then
            Dim d As New DelegateUpdateLabel(AddressOf subUpdateScannerStatusLabel)

            Me.Invoke(d, New Object() {strNewText, colText})
            System.Windows.Forms.Application.DoEvents()
        Else
            If Not boolShutDown Then
                Me.tsslKinectStatus.ForeColor = colText
                Me.tsslKinectStatus.Text = strNewText
            End If
        End If

    End Sub
    Private Sub mnuDefaultElevation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDefaultElevation.Click
        On Error Resume Next

        ' The current default elevation is offered as the prompt's starting text.
        Dim strNewAngle As String = InputBox("Enter Default Elevation Angle (-27 to 27 degrees) ", "Elevation Angle", Str(intDefaultElevation))

        If strNewAngle <> "" And IsNumeric(strNewAngle) Then
            Dim dblNewAngle As Double = CDbl(strNewAngle)
            ' Out-of-range input is clamped rather than rejected: entering 40 stores 27. CShort
            ' then rounds, so -3.6 becomes -4.
            If dblNewAngle < -27 Then dblNewAngle = -27
            If dblNewAngle > 27 Then dblNewAngle = 27
            intDefaultElevation = CShort(dblNewAngle)

            K_Sensor.ElevationAngle = intDefaultElevation
            boolSettingsChanged = True
        End If
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub mnuComboBoxBeams_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuComboBoxBeams.TextChanged
        On Error Resume Next

        ' Val reads the leading number: "64" gives 64, and non-numeric text gives 0.
        intNumberOfBeamsDefault = CShort(Val(CType(Me.mnuComboBoxBeams, ToolStripControlHost).Text))
        boolSettingsChanged = True
        Me.mnuBeams.Text = "Beams           (" & CStr(intNumberOfBeamsDefault) & ")"
        If mnuComboBoxBeams.Visible Then Me.SettingsToolStripMenuItem.HideDropDown()
        Me.Refresh()
    End Sub

    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SettingsToolStripMenuItem.Click
        On Error Resume Next

        ' The menu caption and combo text are refreshed from the current default each time the
        ' Settings menu is clicked.
        Me.mnuBeams.Text = "Beams           (" & CStr(intNumberOfBeamsDefault) & ")"
        CType(Me.mnuComboBoxBeams, ToolStripControlHost).Text = CStr(intNumberOfBeamsDefault)
    End Sub


    ''' <summary>
    ''' The Continuous box of the scanner form the user has open. Default form instances are per
    ''' thread, so the scanner loops ask here: their own classScanner would be a hidden copy.
    ''' </summary>
    Public Shared Function ftnContinuousChecked() As Boolean
        ' The lookup returns False when no scanner form is open.
        Dim frmOpen As classScanner = TryCast(Application.OpenForms("classScanner"), classScanner)
        Return frmOpen IsNot Nothing AndAlso frmOpen.chkContinuous.Checked
    End Function

    ''' <summary>
    ''' Its signature matches subUpdateScannerStatusLabel, so Invoke can re-enter that method on the
    ''' UI thread.
    ''' </summary>
    Public Delegate Sub DelegateUpdateLabel(ByVal strNewText As String, ByVal colText As Color)

End Class

End Namespace
