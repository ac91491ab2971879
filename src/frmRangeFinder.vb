Namespace TorreRio
''' <summary>
''' Range finders 1 to intHighestEnabledRangerNumber, kept in trfRangeFinders. Ranges are in map
''' units. intOffset is the ranger's place on the bot in map cells (X forward, Y left of the
''' centre) and intOrientation its direction in degrees (positive to the left).
''' A ranger's intType says where its range comes from:
'''   0  set from outside (the API "set ranger" command), used as given;
'''   1  an IR ranger on the ER1 analog input of the same number. Its output falls as 1 / distance,
'''      so range (cm) = intCalibrate / reading, where intCalibrate is a reading times its distance
'''      in cm measured once (Calibrate). 0 means not calibrated and intDefaultCalibration is used.
''' A range is capped at sngMaxRange (when that is set); an empty reading gives sngMaxRange.
''' The readings are Shared: the program calls this form's default instance from several threads.
''' </summary>
Public Class frmRangeFinder

    Public Const intRangerTypeExternal As Short = 0
    Public Const intRangerTypeER1Analog As Short = 1
    ' A Sharp IR ranger on a 10-bit input reads about 550 at 10 cm and 70 at 80 cm.
    Const intDefaultCalibration As Integer = 5500

    ' Last raw analog reading of each ranger and the time of the last ER1 read.
    Private Shared intRangerReading(128) As Integer
    Private Shared dateLastER1Reading As Date = Date.MinValue
    ' Set while the boxes are filled, so their changed handlers do not write back.
    Private boolLoading As Boolean = False

#Region "Ranges"
    Public Function ftnRangersAreEnabled() As Boolean
        For intRangerNumber As Integer = 1 To intHighestEnabledRangerNumber
            If trfRangeFinders(intRangerNumber).boolEnable Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Current range of one ranger. An ER1 ranger is read again when its last reading is older
    ''' than half a second.
    ''' </summary>
    Public Function ftnRangeFinderRange(ByVal intRangerNumber As Short) As Single
        Try
            If trfRangeFinders(intRangerNumber).boolEnable And trfRangeFinders(intRangerNumber).intType = intRangerTypeER1Analog Then
                If boolER1Selected And Now.Subtract(dateLastER1Reading).TotalMilliseconds > 500 Then subGetAllRangerReadingsER1()
                Return ftnAnalogToRange(intRangerNumber)
            End If
            Return ftnLimitRange(intRangerNumber, trfRangeFinders(intRangerNumber).sngRange)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnRangeFinderRange :  " & ex.ToString)
            Return 0
        End Try
    End Function

    Private Function ftnAnalogToRange(ByVal intRangerNumber As Integer) As Single
        Dim intCalibration As Integer = trfRangeFinders(intRangerNumber).intCalibrate
        If intCalibration <= 0 Then intCalibration = intDefaultCalibration
        If intRangerReading(intRangerNumber) <= 0 Then Return ftnLimitRange(intRangerNumber, Single.MaxValue)
        Return ftnLimitRange(intRangerNumber, ftnCmToMapUnits(CSng(intCalibration / intRangerReading(intRangerNumber))))
    End Function

    ''' <summary>
    ''' Caps a range at the ranger's sngMaxRange. With no maximum set, "nothing in range" is 0,
    ''' which the obstacle checks skip.
    ''' </summary>
    Private Function ftnLimitRange(ByVal intRangerNumber As Integer, ByVal sngRange As Single) As Single
        Dim sngMaxRange As Single = trfRangeFinders(intRangerNumber).sngMaxRange
        If sngMaxRange > 0 And sngRange > sngMaxRange Then Return sngMaxRange
        If sngRange = Single.MaxValue Then Return 0
        Return sngRange
    End Function

    ''' <summary>
    ''' Reads the ER1 analog inputs ("input analog": one value per input, input n for ranger n) and
    ''' updates the range of every enabled ER1 ranger. With ranger averaging on, a new reading is
    ''' averaged with the previous one.
    ''' </summary>
    Public Sub subGetAllRangerReadingsER1()
        Dim strReadings() As String
        Dim intReading As Integer
        Dim boolAnyER1Ranger As Boolean = False

        Try
            For intRangerNumber As Integer = 1 To intHighestEnabledRangerNumber
                If trfRangeFinders(intRangerNumber).boolEnable And trfRangeFinders(intRangerNumber).intType = intRangerTypeER1Analog Then boolAnyER1Ranger = True
            Next
            If Not boolAnyER1Ranger Or Not boolER1Selected Or boolSimulatedMovement Then Exit Sub

            strReadings = ftnSendCommand("input analog").Trim.Split(" "c)
            dateLastER1Reading = Now
            For intRangerNumber As Integer = 1 To Math.Min(intHighestEnabledRangerNumber, strReadings.Length)
                If trfRangeFinders(intRangerNumber).boolEnable And trfRangeFinders(intRangerNumber).intType = intRangerTypeER1Analog _
                        And strReadings(intRangerNumber - 1) <> "" Then
                    intReading = CInt(Val(strReadings(intRangerNumber - 1)))
                    If boolEnableRangerAveraging And intRangerReading(intRangerNumber) > 0 Then
                        intReading = (intReading + intRangerReading(intRangerNumber)) \ 2
                    End If
                    intRangerReading(intRangerNumber) = intReading
                    trfRangeFinders(intRangerNumber).sngRange = ftnAnalogToRange(intRangerNumber)
                End If
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subGetAllRangerReadingsER1 :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the range of every enabled ranger up to date (before a localization or a scan).
    ''' </summary>
    Public Sub subGetRangerReadings()
        Try
            If boolER1Selected Then subGetAllRangerReadingsER1()
            For intRangerNumber As Short = 1 To intHighestEnabledRangerNumber
                If trfRangeFinders(intRangerNumber).boolEnable Then
                    trfRangeFinders(intRangerNumber).sngRange = ftnRangeFinderRange(intRangerNumber)
                End If
            Next
            boolRangersAreEnabled = ftnRangersAreEnabled()
            If Me.Visible And Not Me.InvokeRequired Then subShowRanger()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subGetRangerReadings :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The beam of a ranger as seen from the centre of the bot: the point the ranger hits
    ''' (sngRange along intOrientation from the ranger's offset) as a range and an angle relative to
    ''' the bot's heading. The pose is not needed for this; callers add tbpPose.Orientation.
    ''' </summary>
    Public Function ftnRangeFinderVector(ByVal tbpPose As typeBotPose, ByVal intRangerNumber As Short, _
                                         ByVal sngRange As Single, ByVal intOrientation As Short) As typeRangeVector
        Dim sngHitForward, sngHitLeft As Single

        Try
            ftnRangeFinderVector.sngRange = sngRange
            ftnRangeFinderVector.sngAngle = intOrientation
            If sngRange <= 0 Then Exit Function
            sngHitForward = trfRangeFinders(intRangerNumber).intOffset.X * sngGridSize + sngRange * Math.Cos(ftnDegreeToRadian(intOrientation))
            sngHitLeft = trfRangeFinders(intRangerNumber).intOffset.Y * sngGridSize + sngRange * Math.Sin(ftnDegreeToRadian(intOrientation))
            ftnRangeFinderVector.sngRange = CSng(Math.Sqrt(sngHitForward * sngHitForward + sngHitLeft * sngHitLeft))
            ftnRangeFinderVector.sngAngle = ftnRadianToDegree(CSng(Math.Atan2(sngHitLeft, sngHitForward)))
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnRangeFinderVector :  " & ex.ToString)
        End Try
    End Function
#End Region

#Region "Form"
    Private Sub frmRangeFinder_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        Try
            If Not Me.Visible Then Exit Sub
            updnFinderNumber.Maximum = Math.Max(1, Math.Min(intHighestEnabledRangerNumber, UBound(trfRangeFinders)))
            subShowRanger()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in frmRangeFinder_VisibleChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub subShowRanger()
        Dim intRangerNumber As Integer = CInt(updnFinderNumber.Value)
        Try
            boolLoading = True
            With trfRangeFinders(intRangerNumber)
                chkEnable.Checked = .boolEnable
                cboType.SelectedIndex = Math.Min(Math.Max(CInt(.intType), 0), cboType.Items.Count - 1)
                updnOffsetX.Value = Math.Min(Math.Max(CDec(.intOffset.X), updnOffsetX.Minimum), updnOffsetX.Maximum)
                updnOffsetY.Value = Math.Min(Math.Max(CDec(.intOffset.Y), updnOffsetY.Minimum), updnOffsetY.Maximum)
                updnOrientation.Value = Math.Min(Math.Max(CDec(.intOrientation), updnOrientation.Minimum), updnOrientation.Maximum)
                updnMaxRange.Value = Math.Min(Math.Max(CDec(.sngMaxRange), updnMaxRange.Minimum), updnMaxRange.Maximum)
                updnCalibrate.Value = Math.Min(Math.Max(CDec(.intCalibrate), updnCalibrate.Minimum), updnCalibrate.Maximum)
                txtReading.Text = intRangerReading(intRangerNumber).ToString
                txtRange.Text = FormatNumber(.sngRange, 1)
            End With
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subShowRanger :  " & ex.ToString)
        Finally
            boolLoading = False
        End Try
    End Sub

    Private Sub updnFinderNumber_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnFinderNumber.ValueChanged
        subShowRanger()
    End Sub

    Private Sub Ranger_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnable.CheckedChanged, cboType.SelectedIndexChanged, _
            updnOffsetX.ValueChanged, updnOffsetY.ValueChanged, updnOrientation.ValueChanged, updnMaxRange.ValueChanged, updnCalibrate.ValueChanged
        If boolLoading Then Exit Sub
        Try
            With trfRangeFinders(CInt(updnFinderNumber.Value))
                .boolEnable = chkEnable.Checked
                .intType = CShort(Math.Max(cboType.SelectedIndex, 0))
                .intOffset.X = CShort(updnOffsetX.Value)
                .intOffset.Y = CShort(updnOffsetY.Value)
                .intOrientation = CShort(updnOrientation.Value)
                .sngMaxRange = CSng(updnMaxRange.Value)
                .intCalibrate = CShort(updnCalibrate.Value)
            End With
            boolRangersAreEnabled = ftnRangersAreEnabled()
            boolSettingsChanged = True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in Ranger_Changed :  " & ex.ToString)
        End Try
    End Sub

    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click
        subGetRangerReadings()
        subShowRanger()
    End Sub

    ''' <summary>
    ''' With an obstacle at the known distance in front of the chosen ER1 ranger, stores reading
    ''' times distance as its calibration.
    ''' </summary>
    Private Sub btnCalibrate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCalibrate.Click
        Dim intRangerNumber As Integer = CInt(updnFinderNumber.Value)
        Try
            subGetAllRangerReadingsER1()
            If intRangerReading(intRangerNumber) > 0 Then
                updnCalibrate.Value = Math.Min(intRangerReading(intRangerNumber) * updnKnownDistance.Value, updnCalibrate.Maximum)
            End If
            subShowRanger()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in btnCalibrate_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Visible = False
    End Sub

    ' Closing by the user only hides the window.
    Private Sub frmRangeFinder_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub
#End Region

End Class
End Namespace
