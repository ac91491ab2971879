Namespace TorreRio
''' <summary>
''' Large view of a landmark or object image. The arm window puts its current object picture in
''' picLM_Large. Clicking the picture closes the view.
''' </summary>
Public Class frmLM_Image

    Private Sub picLM_Large_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picLM_Large.Click
        Me.Visible = False
    End Sub

    ' Closing by the user only hides the view, so the picture set by the arm window stays.
    Private Sub frmLM_Image_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

End Class
End Namespace
