Namespace TorreRio
''' <summary>
''' Shows the bot pose tbpBotPose (timerPoseUpdate keeps the boxes current) and lets the user set
''' it. A box that has the keyboard focus is not refreshed, so a value being typed stays.
''' </summary>
Public Class frmPose

    ' Set while the boxes are filled from tbpBotPose, so their changed handler does not write back.
    Private boolLoading As Boolean = False

    Private Sub timerPoseUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerPoseUpdate.Tick
        If Me.Visible Then subShowPose(False)
    End Sub

    ' On opening every box is filled, also the one that gets the focus.
    Private Sub frmPose_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then subShowPose(True)
    End Sub

    Private Sub subShowPose(ByVal boolAll As Boolean)
        Try
            boolLoading = True
            With tbpBotPose
                If boolAll Or Not updnLocationX.Focused Then updnLocationX.Value = ftnUpDnValue(updnLocationX, .Location.X)
                If boolAll Or Not updnLocationY.Focused Then updnLocationY.Value = ftnUpDnValue(updnLocationY, .Location.Y)
                If boolAll Or Not updnUncertaintyX.Focused Then updnUncertaintyX.Value = ftnUpDnValue(updnUncertaintyX, .LocationUncertainty.X)
                If boolAll Or Not updnUncertaintyY.Focused Then updnUncertaintyY.Value = ftnUpDnValue(updnUncertaintyY, .LocationUncertainty.Y)
                If boolAll Or Not updnOrientation.Focused Then updnOrientation.Value = ftnUpDnValue(updnOrientation, ftnConvertTo360(.Orientation))
                If boolAll Or Not updnOrientationUncertainty.Focused Then updnOrientationUncertainty.Value = ftnUpDnValue(updnOrientationUncertainty, .OrientationUncertainty)
            End With
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subShowPose :  " & ex.ToString)
        Finally
            boolLoading = False
        End Try
    End Sub

    Private Function ftnUpDnValue(ByVal updn As NumericUpDown, ByVal intValue As Integer) As Decimal
        Return Math.Min(Math.Max(CDec(intValue), updn.Minimum), updn.Maximum)
    End Function

    ''' <summary>
    ''' A user edit sets the pose. As when the bot is placed on the map, SLAM particles are shifted
    ''' by the same change (subChangeParticlePose does nothing outside SLAM).
    ''' </summary>
    Private Sub updnPose_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnLocationX.ValueChanged, updnLocationY.ValueChanged, updnUncertaintyX.ValueChanged, updnUncertaintyY.ValueChanged, updnOrientation.ValueChanged, updnOrientationUncertainty.ValueChanged
        Dim tbpNewPose As typeBotPose

        If boolLoading Then Exit Sub
        Try
            ' The orientation box runs from -1 to 360 so the arrows wrap around 0.
            If updnOrientation.Value = 360 Or updnOrientation.Value = -1 Then
                boolLoading = True
                updnOrientation.Value = ftnConvertTo360(CShort(updnOrientation.Value))
                boolLoading = False
            End If

            tbpNewPose.Location.X = CShort(updnLocationX.Value)
            tbpNewPose.Location.Y = CShort(updnLocationY.Value)
            tbpNewPose.LocationUncertainty.X = CShort(updnUncertaintyX.Value)
            tbpNewPose.LocationUncertainty.Y = CShort(updnUncertaintyY.Value)
            tbpNewPose.Orientation = CShort(updnOrientation.Value)
            tbpNewPose.OrientationUncertainty = CShort(updnOrientationUncertainty.Value)

            subChangeParticlePose(tbpNewPose.Location.X - tbpBotPose.Location.X, tbpNewPose.Location.Y - tbpBotPose.Location.Y, _
                                  tbpNewPose.Orientation - tbpBotPose.Orientation)
            tbpBotPose = tbpNewPose
            boolSettingsChanged = True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in updnPose_ValueChanged :  " & ex.ToString)
        Finally
            boolLoading = False
        End Try
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Visible = False
    End Sub

    ' Closing by the user only hides the window, so the default instance and its timer live on.
    Private Sub frmPose_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

End Class
End Namespace
