Imports System.IO
Imports System.Threading

''' <summary>
''' The video window (Tools > Video, frmVideo) on the stand-in camera, which serves the image files
''' of a folder, and face recognition on it (Haar cascade and eigenfaces through OpenCvSharp).
''' Faces: VideoFaces/astro.jpg (skimage's astronaut) and VideoFaces/messi.jpg (OpenCV's sample).
''' </summary>
<Collection("App")>
Public Class VideoTests

    Private Shared ReadOnly strCamera As String = Path.GetFullPath("VideoTestCamera")
    Private Shared ReadOnly strTrained As String = Path.Combine(Application.StartupPath, "TrainedFaces")

    Private Shared ReadOnly Property frmTop As frmTorreRioTop
        Get
            Return CType(AppFixture.frmMain, frmTorreRioTop)
        End Get
    End Property

    ' The video window is the default instance of the program's thread.
    Private Shared Function ftnVideo() As frmVideo
        Return AppFixture.ftnOnUi(Function() My.MyProject.Forms.frmVideo)
    End Function

    Private Shared Function ftnFace(strName As String) As String
        Return Path.GetFullPath("../../../VideoFaces/" & strName)
    End Function

    ' The camera's folder holds these frames only (files or bitmaps); set on the program's thread,
    ' so no frame is half taken when the folder changes.
    Private Shared Sub subCamera(ParamArray objFrames() As Object)
        AppFixture.subOnUi(
            Sub()
                If Directory.Exists(strCamera) Then Directory.Delete(strCamera, True)
                Directory.CreateDirectory(strCamera)
                For intFrame As Integer = 0 To objFrames.Length - 1
                    Dim strFile As String = Path.Combine(strCamera, "frame" & intFrame & ".png")
                    If TypeOf objFrames(intFrame) Is Bitmap Then
                        CType(objFrames(intFrame), Bitmap).Save(strFile, Imaging.ImageFormat.Png)
                    Else
                        File.Copy(CStr(objFrames(intFrame)), Path.ChangeExtension(strFile, ".jpg"))
                    End If
                Next
                Emgu.CV.Capture.CameraFolder = strCamera
            End Sub)
    End Sub

    Private Shared Function ftnMirrored(strFile As String) As Bitmap
        Dim bmpFrame As New Bitmap(strFile)
        bmpFrame.RotateFlip(RotateFlipType.RotateNoneFlipX)
        Return bmpFrame
    End Function

    Private Shared Function ftnTrainedFiles(strPattern As String) As String()
        If Not Directory.Exists(strTrained) Then Return New String() {}
        Return Directory.GetFiles(strTrained, strPattern)
    End Function

    Private Shared Sub subClearTrained()
        If Directory.Exists(strTrained) Then
            For Each strFile As String In Directory.GetFiles(strTrained)
                File.Delete(strFile)
            Next
        End If
    End Sub

    Private Shared Sub subVideoOn()
        AppFixture.subOnUi(Sub() frmTop.mnuVideo.PerformClick())
        Assert.True(boolEnableVideo)
        Assert.True(boolVideoStarted)
    End Sub

    ' Video off, the camera back to its default folder, settings as they were.
    Private Shared Sub subVideoOff()
        If boolEnableVideo Then AppFixture.subOnUi(Sub() frmTop.mnuVideo.PerformClick())
        Emgu.CV.Capture.CameraFolder = Nothing
        If Directory.Exists(strCamera) Then Directory.Delete(strCamera, True)
        boolSettingsChanged = False
    End Sub

    ' Answers a dialog shown on the program's thread: types into its text box (InputBox) or file
    ' name box (OpenFileDialog) and presses its OK/Open button.
    Private Shared Sub subAnswer(strTitle As String, strText As String)
        Dim frmDialog As Form = Nothing
        Assert.True(AppFixture.ftnWaitFor(
            Function()
                frmDialog = AppFixture.ftnOnUi(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = strTitle AndAlso f.Visible))
                Return frmDialog IsNot Nothing
            End Function, 20), "no dialog " & strTitle)
        frmDialog.Invoke(New Action(
            Sub()
                Dim lstControls As List(Of Control) = frmDialog.Controls.Cast(Of Control).ToList()
                Dim ctlText As Control = lstControls.FirstOrDefault(Function(c) c.GetType() Is GetType(TextBox))
                If ctlText Is Nothing Then ctlText = lstControls.First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso CType(c, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList)
                ctlText.Text = strText
                CType(lstControls.First(Function(c) TypeOf c Is Button AndAlso (c.Text = "OK" OrElse c.Text = "Open")), Button).PerformClick()
            End Sub))
    End Sub

    ' Clicks a menu item whose handler shows dialogs; the returned flag is set once it returns.
    Private Shared Function ftnClickLater(mnuItem As ToolStripItem) As ManualResetEvent
        Dim evtDone As New ManualResetEvent(False)
        AppFixture.frmMain.BeginInvoke(New Action(
            Sub()
                mnuItem.PerformClick()
                evtDone.Set()
            End Sub))
        Return evtDone
    End Function

    ' What the program says it sees (subWhoAmI) once a few frames of the camera have been recognized.
    Private Shared Function ftnWhoIsSeen() As String
        Thread.Sleep(1500)
        Dim intLogStart As Integer = AppFixture.ftnLog().Length
        subWhoAmI()
        Return AppFixture.ftnLog().Substring(intLogStart)
    End Function

    <Fact>
    Public Sub VideoShowsTheCameraFramesAndStops()
        Try
            ' Two frames: red, then blue.
            subCamera(ftnFilled(Color.Red), ftnFilled(Color.Blue))
            subVideoOn()
            Dim frm As frmVideo = ftnVideo()
            Assert.True(AppFixture.ftnOnUi(Function() frm.Visible))
            Dim lstSeen As New List(Of Color)
            Assert.True(AppFixture.ftnWaitFor(
                Function()
                    Dim colCentre As Color = AppFixture.ftnOnUi(Function() If(frm.picVideo.Image Is Nothing, Color.Empty, CType(frm.picVideo.Image, Bitmap).GetPixel(10, 10)))
                    If colCentre <> Color.Empty AndAlso (lstSeen.Count = 0 OrElse lstSeen.Last() <> colCentre) Then lstSeen.Add(colCentre)
                    Return lstSeen.Count >= 3
                End Function, 20))
            ' The frames come in the folder's order, over and over, at the camera's resolution.
            Assert.Contains(lstSeen(1).ToArgb(), {Color.Red.ToArgb(), Color.Blue.ToArgb()})
            Assert.Equal(lstSeen(0).ToArgb(), lstSeen(2).ToArgb())
            Assert.NotEqual(lstSeen(0).ToArgb(), lstSeen(1).ToArgb())
            Assert.Equal(New Size(ticCameraResolution.X, ticCameraResolution.Y), AppFixture.ftnOnUi(Function() frm.picVideo.Image.Size))

            ' Tools > Video again closes the window and stops the frames.
            AppFixture.subOnUi(Sub() frmTop.mnuVideo.PerformClick())
            Assert.False(boolEnableVideo)
            Assert.False(boolVideoStarted)
            Assert.True(AppFixture.ftnOnUi(Function() frm.IsDisposed))
        Finally
            subVideoOff()
        End Try
    End Sub

    <Fact>
    Public Sub CameraMenusSetWhatTheCameraUses()
        Dim ticResolution As typeImageCoordinate = ticCameraResolution
        Dim sngFOV As Single = sngCameraFOV, sngOffset As Single = sngCameraOffsetDegrees
        Try
            ' The stand-in camera offers the sizes of its frames.
            subCamera(ftnFilled(Color.Red), New Bitmap(ftnFilled(Color.Blue), 80, 40))
            subVideoOn()
            Dim frm As frmVideo = ftnVideo()
            ' Camera > device: the one stand-in camera, listed once.
            Assert.Equal({"[0, Image folder camera]"}, AppFixture.ftnOnUi(Function() frm.mnuVidSelectComboBox.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray()))
            ' Camera > resolution: the frames come at the size chosen.
            Assert.Equal({"64x48", "80x40"}, AppFixture.ftnOnUi(Function() frm.mnuResolutionSelectComboBox.Items.Cast(Of String).ToArray()))
            AppFixture.subOnUi(
                Sub()
                    ' As the user picks it: the menu open, the list focused.
                    frm.Activate()
                    frm.mnuCamera1.ShowDropDown()
                    frm.mnuResolutionSelectComboBox.Focus()
                    frm.mnuResolutionSelectComboBox.SelectedIndex = 1
                    frm.mnuCamera1.HideDropDown()
                End Sub)
            Assert.Equal(80S, ticCameraResolution.X)
            Assert.Equal(40S, ticCameraResolution.Y)
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() frm.picVideo.Image IsNot Nothing AndAlso frm.picVideo.Image.Size = New Size(80, 40)), 10))
            ' Camera > FOV takes the diagonal angle and keeps the horizontal one: 50 at 80x40 is 50 * 80 / sqrt(80^2 + 40^2).
            Dim evtDone As ManualResetEvent = ftnClickLater(frm.mnuFOV)
            subAnswer("Camera FOV", "50")
            Assert.True(evtDone.WaitOne(10000))
            AppFixture.subOnUi(Sub() frm.mnuCamera1.HideDropDown())
            Assert.Equal(44.72, sngCameraFOV, 2)
            Assert.Contains("(50.0)", AppFixture.ftnOnUi(Function() frm.mnuFOV.Text))
            ' Camera > offset degrees.
            evtDone = ftnClickLater(frm.mnuCameraOffsetDegrees)
            subAnswer("Camera Offset", "-7.5")
            Assert.True(evtDone.WaitOne(10000))
            AppFixture.subOnUi(Sub() frm.mnuCamera1.HideDropDown())
            Assert.Equal(-7.5F, sngCameraOffsetDegrees)

            ' Configure > Landmarks has the same camera menus: the camera listed once, its sizes, the FOV.
            AppFixture.subOnUi(Sub() frmTop.mnuLandmarkSetup.PerformClick())
            Dim frmLM As frmLandmarkConfiguration = AppFixture.ftnOnUi(Function() My.MyProject.Forms.frmLandmarkConfiguration)
            Try
                Assert.Equal({"[0, Image folder camera]"}, AppFixture.ftnOnUi(Function() frmLM.mnuVidSelectComboBox.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray()))
                Assert.Equal({"64x48", "80x40"}, AppFixture.ftnOnUi(Function() frmLM.mnuResolutionSelectComboBox.Items.Cast(Of String).ToArray()))
                evtDone = ftnClickLater(frmLM.mnuFOV)
                subAnswer("Camera FOV", "60")
                Assert.True(evtDone.WaitOne(10000))
                AppFixture.subOnUi(Sub() frmLM.mnuCamera.HideDropDown())
                Assert.Equal(53.67, sngCameraFOV, 2)
                Assert.Contains("(60.0)", AppFixture.ftnOnUi(Function() frmLM.mnuFOV.Text))
            Finally
                AppFixture.subOnUi(Sub() frmLM.OK_Button.PerformClick())
            End Try
        Finally
            subVideoOff()
            ticCameraResolution = ticResolution
            sngCameraFOV = sngFOV
            sngCameraOffsetDegrees = sngOffset
        End Try
    End Sub

    Private Shared Function ftnFilled(colColor As Color) As Bitmap
        Dim bmpFrame As New Bitmap(64, 48)
        Using g As Graphics = Graphics.FromImage(bmpFrame)
            g.Clear(colColor)
        End Using
        Return bmpFrame
    End Function

End Class
