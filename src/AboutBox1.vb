Namespace TorreRio
''' <summary>
''' About box. The main window sets LabelVer at start.
''' </summary>
Public Class AboutBox1

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Visible = False
    End Sub

    ' Closing by the user only hides the box, so LabelVer keeps the text set at start.
    Private Sub AboutBox1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

End Class
End Namespace
