Namespace TorreRio
''' <summary>
''' Landmark editor. The landmark chosen in UpDnLM is an index into tlmLandMarkArray. Edits in the
''' boxes are written to the array at once. The main window's map mouse handlers write the array
''' while the location or validity region boxes hold focus, and timerLmUpdate copies the array
''' back into the boxes, which modMapDraw.subDrawLandMark draws from.
''' </summary>
Public Class frmLandMarkEdit

#Region "Variables"
    ' Shared, like frmArm's flag: the map handlers read them through the default instance.
    Public Shared boolLocationFocused As Boolean = False
    Public Shared boolValidtyRegionFocused As Boolean = False
    ' Set while the boxes are filled from the array, so their changed handlers do not write back.
    Private boolLoading As Boolean = False
#End Region

#Region "Form Load / Close"
    Private Sub subLandMarkEditLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            UpDnLM.Maximum = UBound(tlmLandMarkArray)
            subLmLoad()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subLandMarkEditLoad :  " & ex.ToString)
        End Try
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Close()
    End Sub

    ' Closing by the user only hides the editor, so the default instance and its timer live on.
    Private Sub frmLandMarkEdit_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        boolLocationFocused = False
        boolValidtyRegionFocused = False
        boolViewLM = False
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub
#End Region

#Region "Landmark <-> boxes"
    ''' <summary>
    ''' Fills every box from the chosen landmark.
    ''' </summary>
    Public Sub subLmLoad()
        Try
            boolLoading = True
            With tlmLandMarkArray(CInt(UpDnLM.Value))
                TextBoxName.Text = .LandMarkName
                UpDnLocX.Value = ftnUpDnValue(UpDnLocX, .LandMarkLocation.X)
                UpDnLocY.Value = ftnUpDnValue(UpDnLocY, .LandMarkLocation.Y)
                UpDnHeight.Value = ftnUpDnValue(UpDnHeight, .intLandMarkHeight)
                UpDnValidX.Value = ftnUpDnValue(UpDnValidX, .LandMarkValidRegion.X)
                UpDnValidY.Value = ftnUpDnValue(UpDnValidY, .LandMarkValidRegion.Y)
                UpDnValidWidth.Value = ftnUpDnValue(UpDnValidWidth, .LandMarkValidRegion.Width)
                UpDnValidHeight.Value = ftnUpDnValue(UpDnValidHeight, .LandMarkValidRegion.Height)
                TextBoxRecognized.Text = .LandMarkRecognized.ToString
                TextBoxValid.Text = .LandMarkValid.ToString
            End With
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subLmLoad :  " & ex.ToString)
        Finally
            boolLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies map edits (made by the main window's mouse handlers) into the boxes. A box that has
    ''' the keyboard focus is left alone, so a value being typed is not replaced.
    ''' </summary>
    Private Sub timerLmUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerLmUpdate.Tick
        Try
            If Not Me.Visible Then Exit Sub
            boolLoading = True
            With tlmLandMarkArray(CInt(UpDnLM.Value))
                If Not TextBoxName.Focused Then TextBoxName.Text = .LandMarkName
                If Not UpDnLocX.Focused Then UpDnLocX.Value = ftnUpDnValue(UpDnLocX, .LandMarkLocation.X)
                If Not UpDnLocY.Focused Then UpDnLocY.Value = ftnUpDnValue(UpDnLocY, .LandMarkLocation.Y)
                If Not UpDnValidX.Focused Then UpDnValidX.Value = ftnUpDnValue(UpDnValidX, .LandMarkValidRegion.X)
                If Not UpDnValidY.Focused Then UpDnValidY.Value = ftnUpDnValue(UpDnValidY, .LandMarkValidRegion.Y)
                If Not UpDnValidWidth.Focused Then UpDnValidWidth.Value = ftnUpDnValue(UpDnValidWidth, .LandMarkValidRegion.Width)
                If Not UpDnValidHeight.Focused Then UpDnValidHeight.Value = ftnUpDnValue(UpDnValidHeight, .LandMarkValidRegion.Height)
                TextBoxRecognized.Text = .LandMarkRecognized.ToString
                TextBoxValid.Text = .LandMarkValid.ToString
            End With
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in timerLmUpdate_Tick :  " & ex.ToString)
        Finally
            boolLoading = False
        End Try
    End Sub

    Private Function ftnUpDnValue(ByVal updn As NumericUpDown, ByVal intValue As Integer) As Decimal
        Return Math.Min(Math.Max(CDec(intValue), updn.Minimum), updn.Maximum)
    End Function
#End Region

#Region "Control Code"
    Private Sub UpDnLM_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnLM.ValueChanged
        subLmLoad()
    End Sub

    Private Sub TextBoxName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxName.TextChanged
        If boolLoading Then Exit Sub
        tlmLandMarkArray(CInt(UpDnLM.Value)).LandMarkName = TextBoxName.Text
        boolSettingsChanged = True
    End Sub

    Private Sub UpDnLoc_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnLocX.ValueChanged, UpDnLocY.ValueChanged, UpDnHeight.ValueChanged
        If boolLoading Then Exit Sub
        With tlmLandMarkArray(CInt(UpDnLM.Value))
            .LandMarkLocation.X = CShort(UpDnLocX.Value)
            .LandMarkLocation.Y = CShort(UpDnLocY.Value)
            .intLandMarkHeight = CShort(UpDnHeight.Value)
        End With
        boolSettingsChanged = True
    End Sub

    Private Sub UpDnValid_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnValidX.ValueChanged, UpDnValidY.ValueChanged, UpDnValidWidth.ValueChanged, UpDnValidHeight.ValueChanged
        If boolLoading Then Exit Sub
        tlmLandMarkArray(CInt(UpDnLM.Value)).LandMarkValidRegion = New Rectangle(CInt(UpDnValidX.Value), CInt(UpDnValidY.Value), CInt(UpDnValidWidth.Value), CInt(UpDnValidHeight.Value))
        boolSettingsChanged = True
    End Sub

    ' The last box group that got the focus decides what a mouse action on the map edits. The
    ' flags stay set while the user works on the map, since this form keeps its active control.
    Private Sub UpDnLoc_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnLocX.Enter, UpDnLocY.Enter
        boolLocationFocused = True
        boolValidtyRegionFocused = False
    End Sub

    Private Sub UpDnValid_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnValidX.Enter, UpDnValidY.Enter, UpDnValidWidth.Enter, UpDnValidHeight.Enter
        boolLocationFocused = False
        boolValidtyRegionFocused = True
    End Sub

    Private Sub Other_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpDnLM.Enter, TextBoxName.Enter, UpDnHeight.Enter, OK_Button.Enter
        boolLocationFocused = False
        boolValidtyRegionFocused = False
    End Sub
#End Region

End Class
End Namespace
