' Menu, toolbar and mouse handlers for the main form: they load and save the settings XML, open,
' edit and save the map bitmap, set grid size and units, toggle logging, stop and pause the robot,
' and shut down on close. The map handlers share the same state. After any map change they
' recompute sngZoom from the displayed height over the image height, size the navigation, path and
' wall-distance arrays to the image, rebuild them with subConvertMapToArray, and then call
' subRedraw. Grid, units and debug-graphics changes set boolSettingsChanged, the settings load and
' save handlers clear it, and closing the form offers a save while it is still set.
Imports System.Drawing.Drawing2D
Imports Microsoft.Kinect
Imports System.Math
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports System.Drawing

Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

#Region "Variable Declarations"

#End Region

#Region "Map and Menu Subs"


    ''' <summary>
    ''' Turns a drag from the mouse-down point to the current mouse position into a rectangle with a
    ''' top-left origin and non-negative size. Example: down at (50,80) and now at (30,100) gives Y
    ''' 80, height 20, X 30, width 20. The rectangle goes into the editor spinners and then into the
    ''' landmark that UpDnLM selects.
    ''' </summary>
    Public Sub subLMValidityRegion(ByVal tmcMouseDown As typeMapCoordinate)
        Try
            ' Runs only while dragging in the landmark editor with its validity-region field
            ' focused, and never while a destination or the bot is being placed.
            If boolPlaceDestination = False And boolPlaceBot = False And boolMouseDown = True And frmLandMarkEdit.Visible = True And frmLandMarkEdit.boolValidtyRegionFocused = True Then
                If ftnMouseToMapPosition.Y >= tmcMouseDown.Y Then
                    frmLandMarkEdit.UpDnValidHeight.Value = ftnMouseToMapPosition.Y - tmcMouseDown.Y
                    frmLandMarkEdit.UpDnValidY.Value = tmcMouseDown.Y
                Else
                    frmLandMarkEdit.UpDnValidHeight.Value = tmcMouseDown.Y - ftnMouseToMapPosition.Y
                    frmLandMarkEdit.UpDnValidY.Value = ftnMouseToMapPosition.Y
                End If
                If ftnMouseToMapPosition.X >= tmcMouseDown.X Then
                    frmLandMarkEdit.UpDnValidWidth.Value = ftnMouseToMapPosition.X - tmcMouseDown.X
                    frmLandMarkEdit.UpDnValidX.Value = tmcMouseDown.X
                Else
                    frmLandMarkEdit.UpDnValidWidth.Value = tmcMouseDown.X - ftnMouseToMapPosition.X
                    frmLandMarkEdit.UpDnValidX.Value = ftnMouseToMapPosition.X
                End If
                ' The landmark takes its values from the spinners, not from the raw mouse numbers.
                ' If a NumericUpDown rejects a value outside its range, the exception skips this
                ' copy and is only logged.
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.X = frmLandMarkEdit.UpDnValidX.Value
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Y = frmLandMarkEdit.UpDnValidY.Value
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Width = frmLandMarkEdit.UpDnValidWidth.Value
                tlmLandMarkArray(frmLandMarkEdit.UpDnLM.Value).LandMarkValidRegion.Height = frmLandMarkEdit.UpDnValidHeight.Value
                ' Writing Text keeps each spinner's shown text in step with the Value just set.
                frmLandMarkEdit.UpDnValidX.Text = frmLandMarkEdit.UpDnValidX.Value.ToString
                frmLandMarkEdit.UpDnValidY.Text = frmLandMarkEdit.UpDnValidY.Value.ToString
                frmLandMarkEdit.UpDnValidWidth.Text = frmLandMarkEdit.UpDnValidWidth.Value.ToString
                frmLandMarkEdit.UpDnValidHeight.Text = frmLandMarkEdit.UpDnValidHeight.Value.ToString
                frmLandMarkEdit.subLM_Refresh()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subLMValidityRegion")
        End Try
    End Sub


    ''' <summary>
    ''' Applies a new orientation only when it differs from the pose. It normalises the angle with
    ''' ftnConvertTo360, makes that pose the target, redraws, and writes the normalised value back.
    ''' </summary>
    Private Sub updnOrientation_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnOrientation.ValueChanged
        Try
            If Me.InvokeRequired = False Then
                Application.DoEvents()
                If updnOrientation.Value <> tbpBotPose.Orientation Then
                    ' The spinner stays disabled during the update. Writing the value back raises
                    ' ValueChanged again, but by then the value equals the pose orientation, so
                    ' the nested call does nothing.
                    updnOrientation.Enabled = False
                    tbpBotPose.Orientation = ftnConvertTo360(updnOrientation.Value)
                    tbpTargetPoseGlobal = tbpBotPose
                    subRedraw(tbpBotPose)
                    updnOrientation.Value = tbpBotPose.Orientation
                    updnOrientation.Enabled = True
                End If
            End If
        Catch
            ' Re-enables the spinner if any step threw, so it cannot stay locked.
            updnOrientation.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Each click toggles the stop state, and the 3D border shows it. Only the switch into stop
    ''' acts: it halts the bot, cancels docking and destination driving, logs, and speaks. Toggling
    ''' off changes only the border.
    ''' </summary>
    Private Sub picStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picStop.Click
        On Error Resume Next
        boolStop = Not boolStop
        If boolStop = True Then
            picStop.BorderStyle = BorderStyle.Fixed3D
        Else
            picStop.BorderStyle = BorderStyle.None
        End If
        If boolStop = True Then
            tbpBotPose = ftnBotStop(tbpBotPose)
            boolDock = False
            boolDrivingToDestination = False
            subRedraw(tbpBotPose)
            frmDebug.subWriteLogs(Color.Black, Now & "    >>>>  STOP button was pushed  >>> ")
            ftnSendCommand("play phrase 'By your command.'")
        End If
    End Sub

    ''' <summary>
    ''' Toggles pause and redraws. Only entering pause is logged.
    ''' </summary>
    Private Sub picPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picPause.Click
        On Error Resume Next
        boolPause = Not boolPause
        subRedraw(tbpBotPose)
        If boolPause = True Then
            frmDebug.subWriteLogs(Color.Black, Now & "    >>>>  PAUSE button was pushed  >>> ")
        End If
    End Sub
    ''' <summary>
    ''' Converts the screen mouse position to map-pixel coordinates. It subtracts the form location,
    ''' the picture-box location, padding, margin and fixed offsets of 8 and 29, then divides by the
    ''' zoom and clamps the result to the map. Example: mouse X 500, form 100, box 20, padding 0,
    ''' margin 3 gives 369, and at zoom 1.5 that is 246.
    ''' </summary>
    Private Function ftnMouseToMapPosition() As typeMapCoordinate
        On Error Resume Next
        ftnMouseToMapPosition.X = CDec((((((Control.MousePosition.X - Me.Location.X) - myMap.Location.X) - myMap.Padding.Left) - myMap.Margin.Left) - 8) / sngZoom)
        ftnMouseToMapPosition.Y = CDec((((((Control.MousePosition.Y - Me.Location.Y) - myMap.Location.Y) - myMap.Padding.Top) - myMap.Margin.Top) - 29) / sngZoom)
        ftnMouseToMapPosition = ftnCheckMapArrayLimits(ftnMouseToMapPosition)
    End Function

    ''' <summary>
    ''' Loads the default settings file from the working directory, then recomputes the zoom,
    ''' rebuilds the map arrays and redraws.
    ''' </summary>
    Public Sub mnuLoadSettings_Click(sender As Object, e As EventArgs) Handles mnuLoadSettings.Click
        On Error Resume Next
        StatusDriving.ForeColor = Color.Black
        LoadSettings("TorreRio_Settings.xml")
        boolSettingsChanged = False
        ' Zoom is the displayed height over the image height. Example: a 600-pixel box over a
        ' 400-pixel image gives 1.5.
        sngZoom = myMap.Height / imgMap.Height
        subRedraw(tbpBotPose)
        subConvertMapToArray()
        strStatusDriving = "Waiting for command "
        subRedraw(tbpBotPose)
        ftnSendCommand("play phraseA 'Ready'")
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Cancelling the dialog still runs the refresh below and still clears the settings-changed
    ''' flag.
    ''' </summary>
    Private Sub mnuLoadSettingsFileSelect_Click(sender As Object, e As EventArgs) Handles mnuLoadSettingsFileSelect.Click
        On Error Resume Next
        StatusDriving.ForeColor = Color.Black
        OpenFD.Title = "Load TorreRio Settings"
        OpenFD.Filter = "xml Files(*.xml)|*.xml"
        If OpenFD.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            'nop
        Else
            LoadSettings(OpenFD.FileName)
        End If
        boolSettingsChanged = False
        sngZoom = myMap.Height / imgMap.Height
        subRedraw(tbpBotPose)
        subConvertMapToArray()
        strStatusDriving = "Waiting for command "
        subRedraw(tbpBotPose)
        ftnSendCommand("play phraseA 'Ready'")
        Application.DoEvents()
    End Sub
    Public Sub mnuSaveSettings_Click(sender As Object, e As EventArgs) Handles mnuSaveSettings.Click
        On Error Resume Next
        ' The flag is cleared only when SaveSettings reports success.
        If SaveSettings("TorreRio_Settings.xml") Then boolSettingsChanged = False
        subRedraw(tbpBotPose)
    End Sub
    ''' <summary>
    ''' The flag is cleared even on cancel, so closing the form will not ask again.
    ''' </summary>
    Private Sub mnuSaveSettingsFileSelect_Click(sender As Object, e As EventArgs) Handles mnuSaveSettingsFileSelect.Click
        On Error Resume Next
        Dim FD As New System.Windows.Forms.SaveFileDialog()
        FD.Title = "TorreRio Settings Changed - Save?"
        FD.Filter = "xml Files(*.xml)|*.xml"
        If FD.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            'nop
        Else
            SaveSettings(FD.FileName)
        End If
        boolSettingsChanged = False
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub

    Private Sub mnuNewLog_Click(sender As Object, e As EventArgs) Handles mnuNewLog.Click
        On Error Resume Next
        ' Deletes the log in the working directory if it exists. AllDialogs may show confirmation
        ' or progress, and DoNothing makes a user cancel return quietly instead of throwing.
        If Dir("TorreRio_Log.txt") <> "" Then My.Computer.FileSystem.DeleteFile("TorreRio_Log.txt", FileIO.UIOption.AllDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub
    Private Sub mnuOpenMapLog_Click(sender As Object, e As EventArgs) Handles mnuOpenMapLog.Click
        On Error Resume Next
        Process.Start("notepad", "TorreRio_Log.txt")
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Turning verbose on sets all nine debug flags to True. Turning it off leaves them as they
    ''' were.
    ''' </summary>
    Private Sub mnuVerboseLogFile_Click(sender As Object, e As EventArgs) Handles mnuVerboseLogFile.Click
        On Error Resume Next
        boolVerboseLogFile = Not boolVerboseLogFile
        mnuVerboseLogFile.Checked = boolVerboseLogFile
        If boolVerboseLogFile = True Then
            boolDebugLWM = boolVerboseLogFile
            boolDebugER1IF = boolVerboseLogFile
            boolDebugAPI_IF = boolVerboseLogFile
            boolDebugOdometry = boolVerboseLogFile
            boolDebugLocalize2D = boolVerboseLogFile
            boolDebugKinect = boolVerboseLogFile
            boolDebugDock = boolVerboseLogFile
            boolDebugDrive = boolVerboseLogFile
            boolDebugObstacle = boolVerboseLogFile
        End If
        Application.DoEvents()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Close raises FormClosed, which runs me_exit.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Shuts down in order: it halts the bot, blocks RoboRealm control, stops the watchdog, marks
    ''' the Kinect disconnected, and releases the map bitmap. It then sets the shutdown flags, ends
    ''' the helper processes and offers a save. Under On Error Resume Next, a failing step does not
    ''' stop the later ones.
    ''' </summary>
    Private Sub me_exit(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        On Error Resume Next
        tbpBotPose = ftnBotStop(tbpBotPose)
        boolAllowRoboRealmToControlBot = False
        timerWatchDog.Enabled = False
        boolKinectConnected = False
        bmpMap.Dispose()
        ftnSendCommand("play phrase 'Goodby'")
        boolShutDown = True
        boolStop = True
        ' Each process with this name is first asked to close its main window and then killed.
        Dim OtherProcess() As Process = Process.GetProcessesByName("GotAGlyph")
        For index = 0 To OtherProcess.Count - 1
            OtherProcess(index).CloseMainWindow()
            OtherProcess(index).Kill()
        Next
        If boolSettingsChanged = True Then
            mnuSaveSettingsFileSelect_Click(sender, e)
        End If
        subWait(3000)
    End Sub

#End Region

    ''' <summary>
    ''' Refreshes the Grid Size and Grid Units captions with the current values.
    ''' </summary>
    Private Sub mnuMap_Click(sender As Object, e As EventArgs)
        On Error Resume Next
        mnuGridSize.Text = "Grid Size            (" & sngGridSize & ")"
        mnuUnits.Text = "Grid Units           (" & strUnits & ")"
    End Sub

    ''' <summary>
    ''' Opens a chosen bitmap in Paint, waits for Paint to exit, then reloads it as the map. The box
    ''' is sized to the image, so the zoom comes out as 1. The arrays are then resized and rebuilt.
    ''' </summary>
    Private Sub mnuEditMap_Click(sender As Object, e As EventArgs) Handles mnuEditMap.Click
        Try
            OpenFD.Title = "Edit a Map"
            OpenFD.Filter = "BitMap Files(*.bmp)|*.bmp"
            If OpenFD.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                'nop
            Else
                If Me.InvokeRequired = False Then Application.DoEvents()
                ' Image.FromFile keeps its file open until disposed. Both images are released here
                ' so Paint can save over the file.
                imgMap.Dispose()
                bmpMap.Dispose()
                Dim myProcess As Process = Process.Start("mspaint", """" & OpenFD.FileName & """")
                myProcess.WaitForExit()
                imgMap = Image.FromFile(OpenFD.FileName)
                myMap.Image = imgMap
                bmpMap = Image.FromFile(OpenFD.FileName)
                myMap.Height = imgMap.Height
                myMap.Width = imgMap.Width
                ' ReDim bounds are upper indices, so each array has width+1 by height+1 elements.
                ReDim byteNavigationMap(imgMap.Width, imgMap.Height)
                ReDim intPathArray(imgMap.Width, imgMap.Height)
                ReDim byteDistanceFromWallArray(imgMap.Width, imgMap.Height)
                subConvertMapToArray()
            End If
            If Me.InvokeRequired = False Then Application.DoEvents()
            sngZoom = myMap.Height / imgMap.Height
            subRedraw(tbpBotPose)
            Application.DoEvents()
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in mnuEditMap_Click")
        End Try
    End Sub

    Public Sub mnuOpenMap_Click(sender As Object, e As EventArgs) Handles mnuOpenMap.Click
        On Error Resume Next
        OpenFD.Title = "Open a New Map"
        OpenFD.Filter = "BitMap Files(*.bmp)|*.bmp"
        If OpenFD.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            'nop
        Else
            subOpenMap(OpenFD.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Saves the working bitmap bmpMap, not the displayed imgMap.
    ''' </summary>
    Private Sub mnuSaveMap_Click(sender As Object, e As EventArgs) Handles mnuSaveMap.Click
        On Error Resume Next
        Dim FD As New System.Windows.Forms.SaveFileDialog()
        FD.Title = "Save a copy of the map"
        FD.Filter = "BitMap Files(*.bmp)|*.bmp"
        If FD.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            'nop
        Else
            bmpMap.Save(FD.FileName)
        End If
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Loads a map while keeping the current zoom. The new image is read before the old ones are
    ''' disposed, so a bad file leaves the current map in place.
    ''' </summary>
    Public Sub subOpenMap(ByVal strFileName As String)
        Try
            Dim imgNew As Image = Image.FromFile(strFileName)
            imgMap.Dispose()
            bmpMap.Dispose()
            imgMap = imgNew
            ' The box size is rounded to whole pixels, so the zoom is recomputed afterwards.
            ' Example: a 333-pixel image at 1.5 gives 499.5, which rounds to 500, and the zoom
            ' becomes 500/333, about 1.5015.
            myMap.Height = imgMap.Height * sngZoom
            myMap.Width = imgMap.Width * sngZoom
            Me.Width = myMap.Width + 80
            Me.Height = myMap.Height + 150
            sngZoom = myMap.Height / imgMap.Height
            ReDim byteNavigationMap(imgMap.Width, imgMap.Height)
            ReDim intPathArray(imgMap.Width, imgMap.Height)
            ReDim byteDistanceFromWallArray(imgMap.Width, imgMap.Height)
            myMap.Image = imgMap
            ' bmpMap is a separate bitmap copied from the image, so disposing either later does
            ' not affect the other.
            bmpMap = New Bitmap(imgMap, imgMap.Width, imgMap.Height)
            ' With SLAM active the arrays are left empty at the new size rather than built from
            ' the bitmap.
            If boolSlam = False Then
                subConvertMapToArray()
            End If
            subRedraw(tbpBotPose)
            Application.DoEvents()
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subOpenMap")
        End Try
    End Sub

    Private Sub mnuGridSize_Click(sender As Object, e As EventArgs) Handles mnuGridSize.Click
        On Error Resume Next
        Dim response As String
        ' InputBox returns an empty string on cancel, so a blank or non-numeric answer keeps the
        ' old size, and zero or a negative value becomes 1. Either way the settings are marked
        ' changed and the arrays are rebuilt.
        response = InputBox("How big is each grid square ? ", "Grid Size", Str(sngGridSize), -1, -1)
        If response <> "" And IsNumeric(response) = True Then
            sngGridSize = CSng(response)
            If sngGridSize <= 0 Then
                sngGridSize = 1
            End If
        End If
        mnuGridSize.Text = "Grid Size            (" & sngGridSize & ")"
        boolSettingsChanged = True
        subConvertMapToArray()
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub

    Private Sub mnuMapUnits_Click(sender As Object, e As EventArgs) Handles mnuMapUnits.Click
        On Error Resume Next
        ' The unit name is taken from the clicked item's caption. The cached distances are then
        ' recomputed in the new units.
        strUnits = mnuMapUnits.Text
        mnuUnits.Text = "Grid Units           (" & strUnits & ")"
        boolSettingsChanged = True
        subRecalculatePreDefinedDistances()
        subRedraw(tbpBotPose)
    End Sub

    ''' <summary>
    ''' Caches distances in map units through ftnInchesToMapUnits. One sigma is five inches, and the
    ''' 1.5- and 2-sigma values are multiples of it.
    ''' </summary>
    Public Sub subRecalculatePreDefinedDistances()
        sngOneSigma = ftnInchesToMapUnits(5)
        sngOneDotFiveSigma = 1.5 * sngOneSigma
        sngTwoSigma = 2 * sngOneSigma
        sngOneInch = ftnInchesToMapUnits(1)
        sngTwoInches = ftnInchesToMapUnits(2)
        sngThreeInches = ftnInchesToMapUnits(3)
        sngFourInches = ftnInchesToMapUnits(4)
        sngFiveInches = ftnInchesToMapUnits(5)
        sngSixInches = ftnInchesToMapUnits(6)
        sngTenInches = ftnInchesToMapUnits(10)
        sngFifteenInches = ftnInchesToMapUnits(15)
        sngTwentyFiveInches = ftnInchesToMapUnits(25)
        sngFortyInches = ftnInchesToMapUnits(40)
        sngSixtyFiveInches = ftnInchesToMapUnits(65)
    End Sub
    ''' <summary>
    ''' Toggles debug graphics and marks the settings changed, so the choice is saved with them.
    ''' </summary>
    Private Sub mnuShowMore_Click(sender As Object, e As EventArgs) Handles mnuShowDebugGraphics.Click
        On Error Resume Next
        boolShowMore = Not boolShowMore
        mnuShowDebugGraphics.Checked = boolShowMore
        boolSettingsChanged = True
        subRedraw(tbpBotPose)
    End Sub

    ''' <summary>
    ''' Reloads the landmark editor's picture before showing and focusing it.
    ''' </summary>
    Private Sub mnuViewLM_Click(sender As Object, e As EventArgs) Handles mnuViewLM.Click
        On Error Resume Next
        boolViewLM = True
        frmLandMarkEdit.picLmLoad()
        frmLandMarkEdit.Visible = boolViewLM
        frmLandMarkEdit.Focus()
    End Sub
    ''' <summary>
    ''' Shows and focuses the Kinect configuration window.
    ''' </summary>
    Private Sub KinectConfigureToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KinectConfigureToolStripMenuItem.Click
        On Error Resume Next
        frmKinectConfigure.Visible = True
        frmKinectConfigure.Focus()
        subRedraw(tbpBotPose)
        Application.DoEvents()
    End Sub


End Class
End Namespace
