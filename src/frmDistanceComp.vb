Namespace TorreRio
''' <summary>
''' Distance compensation (Hero). The coefficients describe the distance the bot really travels
''' for a commanded distance d: x2 * d^2 + x1 * d + x0. modIF_Hero_Top.ftnFwdCorrectionFactor
''' scales each forward command by d / (that distance). x2 = 0, x1 = 1, x0 = 0 means no correction.
''' Edits take effect at once; Cancel puts back the values the window opened with.
''' </summary>
Public Class frmDistanceComp

    Private sngSavedCoeff_x0, sngSavedCoeff_x1, sngSavedCoeff_x2 As Single
    ' Set while the boxes are filled, so their changed handler does not write back.
    Private boolLoading As Boolean = False

    Private Sub frmDistanceComp_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        Try
            If Not Me.Visible Then Exit Sub
            sngSavedCoeff_x0 = sngDistanceCorrectionCoeff_x0
            sngSavedCoeff_x1 = sngDistanceCorrectionCoeff_x1
            sngSavedCoeff_x2 = sngDistanceCorrectionCoeff_x2
            boolLoading = True
            updnCoeff_x0.Value = Math.Min(Math.Max(CDec(sngDistanceCorrectionCoeff_x0), updnCoeff_x0.Minimum), updnCoeff_x0.Maximum)
            updnCoeff_x1.Value = Math.Min(Math.Max(CDec(sngDistanceCorrectionCoeff_x1), updnCoeff_x1.Minimum), updnCoeff_x1.Maximum)
            updnCoeff_x2.Value = Math.Min(Math.Max(CDec(sngDistanceCorrectionCoeff_x2), updnCoeff_x2.Minimum), updnCoeff_x2.Maximum)
            boolLoading = False
            subShowSentDistance()
        Catch ex As Exception
            boolLoading = False
            frmDebug.subWriteLogs(" EXCEPTION in frmDistanceComp_VisibleChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnCoeff_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnCoeff_x0.ValueChanged, updnCoeff_x1.ValueChanged, updnCoeff_x2.ValueChanged
        If boolLoading Then Exit Sub
        sngDistanceCorrectionCoeff_x0 = CSng(updnCoeff_x0.Value)
        sngDistanceCorrectionCoeff_x1 = CSng(updnCoeff_x1.Value)
        sngDistanceCorrectionCoeff_x2 = CSng(updnCoeff_x2.Value)
        boolSettingsChanged = True
        subShowSentDistance()
    End Sub

    Private Sub updnTestDistance_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnTestDistance.ValueChanged
        subShowSentDistance()
    End Sub

    ''' <summary>
    ''' Shows what a forward command of the test distance is turned into.
    ''' </summary>
    Private Sub subShowSentDistance()
        Dim sngDistance As Single = CSng(updnTestDistance.Value)
        lblSentDistance.Text = FormatNumber(sngDistance * ftnFwdCorrectionFactor(sngDistance), 2)
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Visible = False
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        sngDistanceCorrectionCoeff_x0 = sngSavedCoeff_x0
        sngDistanceCorrectionCoeff_x1 = sngSavedCoeff_x1
        sngDistanceCorrectionCoeff_x2 = sngSavedCoeff_x2
        Me.Visible = False
    End Sub

    ' Closing by the user only hides the window (keeping the values), like OK.
    Private Sub frmDistanceComp_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

End Class
End Namespace
