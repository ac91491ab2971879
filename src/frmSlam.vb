Namespace TorreRio
''' <summary>
''' SLAM window. The main window's SLAM menu opens the map, sets boolSlam, calls subSlamInit and
''' then seeds the particles (subInitParticles). From then on the background monitor refines the
''' particles while the bot moves, and destinations picked on the map are driven to. Explore runs
''' modSLAM's exploration loop (subSlamTop); Stop SLAM ends exploration and SLAM.
''' The map display choice (mnuMap*) and the wait after each move (radioWaitForScan, updnTime) are
''' read by modSLAM.
''' </summary>
Public Class frmSlam

    Private boolExploring As Boolean = False
    ' Set while subSlamInit resets the particle choice, so no stale particle map is drawn.
    Private boolLoading As Boolean = False

    ''' <summary>
    ''' Makes the SLAM map from the map just opened: byteSlamRawMapArray, the navigation array and
    ''' the SLAM picture bmpSlamMap, through modSLAM.subLoadSlamMapArray.
    ''' </summary>
    Public Sub subSlamInit()
        Try
            If Not (mnuMapRaw.Checked Or mnuMapThreshold.Checked Or mnuMapSmooth.Checked Or mnuMapEdge.Checked) Then
                mnuMapRaw.Checked = True
            End If
            boolLoading = True
            updnMapSelect.Maximum = intParticles - 1
            updnMapSelect.Value = 0
            boolLoading = False

            ' The SLAM arrays and picture take the size and contents of the current map.
            ReDim byteSlamRawMapArray(intMapWidth, intMapHeight)
            bmpSlamMap = CType(bmpMap.Clone, Bitmap)
            subLoadSlamMapArray()

            btnExplore.Enabled = Not boolExploring
        Catch ex As Exception
            boolLoading = False
            frmDebug.subWriteLogs(" EXCEPTION in subSlamInit :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the exploration loop here on the UI thread, as modSLAM expects (it pumps messages, so
    ''' Stop SLAM still gets through). The loop ends on boolStop and then clears boolSlam itself.
    ''' </summary>
    Private Sub btnExplore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExplore.Click
        If boolExploring Then Exit Sub
        Try
            boolExploring = True
            btnExplore.Enabled = False
            boolStop = False
            boolSlam = True
            subSlamTop(sender, e)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in btnExplore_Click :  " & ex.ToString)
        Finally
            boolExploring = False
            btnExplore.Enabled = True
        End Try
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        subSlamStop()
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Stops the bot's current job. A running exploration loop clears boolSlam when it ends;
    ''' otherwise SLAM is switched off here.
    ''' </summary>
    Public Sub subSlamStop()
        boolStop = True
        If Not boolExploring Then boolSlam = False
        frmDebug.subWriteLogs(" SLAM stopped by the user")
    End Sub

    ' Closing the window by the user stops SLAM and hides the window, so the default instance
    ' that modSLAM reads stays.
    Private Sub frmSlam_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            subSlamStop()
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The four map displays exclude each other.
    ''' </summary>
    Private Sub mnuMapDisplay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMapRaw.Click, mnuMapThreshold.Click, mnuMapSmooth.Click, mnuMapEdge.Click
        Try
            mnuMapRaw.Checked = sender Is mnuMapRaw
            mnuMapThreshold.Checked = sender Is mnuMapThreshold
            mnuMapSmooth.Checked = sender Is mnuMapSmooth
            mnuMapEdge.Checked = sender Is mnuMapEdge
            If boolSlam Then subDisplaySlamMap()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuMapDisplay_Click :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the chosen particle's map on the main map. It is drawn only while the bot stands and
    ''' no localization runs; the next localization draws the best particle's map again.
    ''' </summary>
    Private Sub updnMapSelect_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnMapSelect.ValueChanged
        Dim intParticleNumber As Integer = CInt(updnMapSelect.Value)
        If boolLoading Then Exit Sub
        Try
            If boolSlam And Not boolLocalizationInProgress And Not tmiMoveInfo.boolBotIsMoving Then
                subConvertOccupencyOddsToMap(intParticleNumber)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in updnMapSelect_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

End Class
End Namespace
