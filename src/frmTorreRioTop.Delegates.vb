' Declares two delegate types: one with an event-handler signature and one taking a ByRef string.
Namespace TorreRio
Partial Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    Public Delegate Sub DelegateLoadSettings(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub DelegateOpenMap(ByRef strFileName As String)
End Class
End Namespace
