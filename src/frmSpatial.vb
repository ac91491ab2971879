Namespace TorreRio
''' <summary>
''' The Phidget spatial board used as the compass. frmCompass opens it (subPhidgetSpatialLoad) and
''' closes it (spatial_Detach). While a board with compass axes is attached, boolCompassAttached is
''' True and each data event sets intCompassOrientation, the heading in degrees (0 to 359) that
''' frmCompass turns into the bot's orientation with intCompassOrientationOffset.
''' </summary>
Public Class frmSpatial
    Inherits Form

    Public WithEvents spatial As Phidgets.Spatial

    Public Sub New()
        Me.Text = "Compass (Phidget Spatial)"
    End Sub

    Public Sub subPhidgetSpatialLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If spatial Is Nothing Then spatial = New Phidgets.Spatial
            ' open returns at once; a board found later raises Attach.
            spatial.open()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subPhidgetSpatialLoad :  " & ex.ToString)
        End Try
    End Sub

    Private Sub spatial_Attach(ByVal sender As Object, ByVal e As Phidgets.Events.AttachEventArgs) Handles spatial.Attach
        boolCompassAttached = spatial.compassAxes.Count > 0
        If boolDebugCompass Then frmDebug.subWriteLogs(" spatial_Attach : compass axes = " & spatial.compassAxes.Count)
    End Sub

    ''' <summary>
    ''' Called when the board detaches and by frmCompass when it closes; then the board is also
    ''' closed.
    ''' </summary>
    Public Sub spatial_Detach(ByVal sender As Object, ByVal e As System.EventArgs) Handles spatial.Detach
        Try
            boolCompassAttached = False
            If sender IsNot spatial AndAlso spatial IsNot Nothing Then spatial.close()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in spatial_Detach :  " & ex.ToString)
        End Try
    End Sub

    Private Sub spatial_SpatialData(ByVal sender As Object, ByVal e As Phidgets.Events.SpatialDataEventArgs) Handles spatial.SpatialData
        Try
            ' The heading of the board's x axis from the horizontal field, board held level. The
            ' mounting is corrected by intCompassOrientationOffset.
            Dim dblField() As Double = e.spatialData(e.spatialData.Length - 1).MagneticField
            If dblField.Length < 2 Then Exit Sub
            Dim dblHeading As Double = Math.Atan2(dblField(1), dblField(0)) * 180 / Math.PI
            intCompassOrientation = CShort((Math.Round(dblHeading) + 360) Mod 360)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in spatial_SpatialData :  " & ex.ToString)
        End Try
    End Sub

End Class
End Namespace
