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

    ' The camera's folder holds these frames only; set on the program's thread, so no frame is
    ' half taken when the folder changes.
    Private Shared Sub subCamera(ParamArray bmpFrames() As Bitmap)
        AppFixture.subOnUi(
            Sub()
                If Directory.Exists(strCamera) Then Directory.Delete(strCamera, True)
                Directory.CreateDirectory(strCamera)
                For intFrame As Integer = 0 To bmpFrames.Length - 1
                    bmpFrames(intFrame).Save(Path.Combine(strCamera, "frame" & intFrame & ".png"), Imaging.ImageFormat.Png)
                Next
                Emgu.CV.Capture.CameraFolder = strCamera
            End Sub)
    End Sub

    ' A 4:3 camera frame (160x120) with a face of VideoFaces in the middle, mirrored if asked.
    Private Shared Function ftnFrame(strFace As String, Optional boolMirrored As Boolean = False) As Bitmap
        Dim bmpFrame As New Bitmap(160, 120)
        Using bmpFace As New Bitmap(ftnFace(strFace)), g As Graphics = Graphics.FromImage(bmpFrame)
            If boolMirrored Then bmpFace.RotateFlip(RotateFlipType.RotateNoneFlipX)
            g.Clear(Color.Gray)
            g.DrawImage(bmpFace, 20, 0, 120, 120)
        End Using
        Return bmpFrame
    End Function

    ' Pixels of the shown frame in exactly this colour.
    Private Shared Function ftnShownPixels(frm As frmVideo, colColor As Color) As Integer
        Return AppFixture.ftnOnUi(
            Function()
                Dim bmpShown As Bitmap = CType(frm.picVideo.Image, Bitmap)
                Dim intCount As Integer = 0
                If bmpShown Is Nothing Then Return 0
                For intX As Integer = 0 To bmpShown.Width - 1 Step 2
                    For intY As Integer = 0 To bmpShown.Height - 1 Step 2
                        If bmpShown.GetPixel(intX, intY).ToArgb() = colColor.ToArgb() Then intCount += 1
                    Next
                Next
                Return intCount
            End Function)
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
        ' Mono's file dialog makes thumbnails of the folder's images on a thread of its own, and
        ' closing it while that thread is at work never returns: the user waits for them too.
        If TypeOf frmDialog.Controls(0) Is ToolBar Then Thread.Sleep(3000)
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

    ' What the program says it sees (subWhoAmI) once a few frames of the camera are recognized.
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
            Dim lstSeen As New List(Of Color), imgFirst As Image = Nothing
            Assert.True(AppFixture.ftnWaitFor(
                Function()
                    If imgFirst Is Nothing Then imgFirst = AppFixture.ftnOnUi(Function() frm.picVideo.Image)
                    Dim colPixel As Color = AppFixture.ftnOnUi(Function() If(frm.picVideo.Image Is Nothing, Color.Empty, CType(frm.picVideo.Image, Bitmap).GetPixel(10, 10)))
                    If colPixel <> Color.Empty AndAlso (lstSeen.Count = 0 OrElse lstSeen.Last() <> colPixel) Then lstSeen.Add(colPixel)
                    Return lstSeen.Count >= 3
                End Function, 20))
            ' The frames come in the folder's order, over and over, at the camera's resolution.
            Assert.Contains(lstSeen(1).ToArgb(), {Color.Red.ToArgb(), Color.Blue.ToArgb()})
            Assert.Equal(lstSeen(0).ToArgb(), lstSeen(2).ToArgb())
            Assert.NotEqual(lstSeen(0).ToArgb(), lstSeen(1).ToArgb())
            Assert.Equal(New Size(ticCameraResolution.X, ticCameraResolution.Y), AppFixture.ftnOnUi(Function() frm.picVideo.Image.Size))
            ' A frame shown is freed once the next one takes its place.
            Assert.Throws(Of ArgumentException)(Function() imgFirst.Width)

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
            ' The camera saved in the settings is gone: the one there is used.
            intVideoSource = 1
            subVideoOn()
            Assert.Equal(0, intVideoSource)
            Dim frm As frmVideo = ftnVideo()
            Assert.True(AppFixture.ftnWaitFor(Function() AppFixture.ftnOnUi(Function() frm.picVideo.Image IsNot Nothing), 10))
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
            ' Camera > FOV takes the diagonal angle and keeps the horizontal one:
            ' 50 at 80x40 is 50 * 80 / sqrt(80^2 + 40^2).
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

            ' Configure > Landmarks has the same camera menus: the camera listed once, its sizes,
            ' the FOV.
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
            intVideoSource = 0
            ticCameraResolution = ticResolution
            sngCameraFOV = sngFOV
            sngCameraOffsetDegrees = sngOffset
        End Try
    End Sub

    <Fact>
    Public Sub FaceRecognitionBoxesAndNamesTrainedFacesAndKeepsUnknownOnesAsUnidentified()
        Try
            subClearTrained()
            subCamera(ftnFrame("astro.jpg"))
            subVideoOn()
            Dim frm As frmVideo = ftnVideo()
            ' Face Recognition > Enable: the face is boxed in red, and kept, as nobody knows it, as
            ' unidentified.
            AppFixture.subOnUi(Sub() frm.mnuEnableFaceRecognition.PerformClick())
            Assert.True(boolEnableFaceRecognition)
            Assert.True(AppFixture.ftnWaitFor(Function() ftnTrainedFiles("face_unidentified_*.jpg").Length >= 2, 20))
            Assert.True(AppFixture.ftnWaitFor(Function() ftnShownPixels(frm, Color.Red) > 100, 10))
            ' The user names those faces in the trained faces folder, and someone else comes before
            ' the camera.
            Dim strSeen() As String = AppFixture.ftnOnUi(
                Function()
                    Dim strFiles() As String = ftnTrainedFiles("face_unidentified_*.jpg")
                    subCamera(ftnFrame("messi.jpg"))
                    Return strFiles
                End Function)
            For intFile As Integer = 0 To strSeen.Length - 1
                File.Move(strSeen(intFile), Path.Combine(strTrained, "face_eileen_" & intFile & ".jpg"))
            Next
            Assert.True(AppFixture.ftnWaitFor(Function() ftnTrainedFiles("face_unidentified_*.jpg").Length >= 2, 20))
            ' Once the training is loaded again, the named face is named and the other stays
            ' unidentified.
            AppFixture.subOnUi(Sub() frm.retrain())
            Assert.True(boolTrained)
            Assert.Contains("Speech:  I see unidentified", ftnWhoIsSeen())
            subCamera(ftnFrame("astro.jpg"))
            Assert.Contains("Speech:  I see eileen", ftnWhoIsSeen())
            Assert.True(ftnShownPixels(frm, Color.LightGreen) > 0)

            ' Recognition off: the loop that keeps unknown faces ends once it has a name to wait for.
            Dim intEnds As Integer = ftnCount(AppFixture.ftnLog(), "subTrainWebcam :  END")
            strPersonName = ""
            Assert.True(AppFixture.ftnWaitFor(Function() ftnCount(AppFixture.ftnLog(), "subTrainWebcam :  END") > intEnds, 20))
            AppFixture.subOnUi(Sub() frm.mnuEnableFaceRecognition.PerformClick())
            Assert.False(boolEnableFaceRecognition)
            Thread.Sleep(1500)
            ' Closing the video forgets the unidentified faces.
            AppFixture.subOnUi(Sub() frmTop.mnuVideo.PerformClick())
            Assert.Empty(ftnTrainedFiles("face_unidentified_*.jpg"))
            Assert.NotEmpty(ftnTrainedFiles("face_eileen_*.jpg"))
        Finally
            boolEnableFaceRecognition = False
            subVideoOff()
            subClearTrained()
            boolTrained = False
        End Try
    End Sub

    <Fact>
    Public Sub FacesTrainedFromAPhotoAndTheWebcamAreRecognized()
        Try
            subClearTrained()
            subCamera(ftnFrame("astro.jpg"))
            subVideoOn()
            Dim frm As frmVideo = ftnVideo()
            AppFixture.subOnUi(Sub() frmTop.mnuFaceRecognition.PerformClick())
            Assert.True(boolEnableFaceRecognition)
            ' Train Webcam: ten faces from the camera's frames, each one saved as it was seen.
            subCamera(ftnFrame("messi.jpg"), ftnFrame("messi.jpg", True))
            Dim evtDone As ManualResetEvent = ftnClickLater(frm.mnuTrainWebcam)
            subAnswer("Name", "Lionel")
            Assert.True(evtDone.WaitOne(40000))
            Dim strWebcam() As String = ftnTrainedFiles("face_lionel_*.jpg")
            Assert.Equal(10, strWebcam.Length)
            Assert.True(strWebcam.Select(Function(f) Convert.ToBase64String(File.ReadAllBytes(f))).Distinct().Count() > 1)
            ' Trained on those alone: a frame with that face and an untrained one (no name) boxes
            ' both and logs no exception.
            AppFixture.subOnUi(Sub() frm.retrain())
            Dim bmpBoth As New Bitmap(320, 240)
            Using g As Graphics = Graphics.FromImage(bmpBoth)
                g.Clear(Color.Gray)
                g.DrawImage(ftnFrame("messi.jpg"), 0, 60)
                g.DrawImage(ftnFrame("astro.jpg"), 160, 60)
            End Using
            Dim intLogStart As Integer = AppFixture.ftnLog().Length
            subCamera(bmpBoth)
            Dim fldFaces As FieldInfo = GetType(frmVideo).Assembly.GetType("TorreRio.modFaceRecognition").GetField("tfrFacesRecognized", BindingFlags.NonPublic Or BindingFlags.Static)
            Assert.True(AppFixture.ftnWaitFor(Function() CType(fldFaces.GetValue(Nothing), typeFaceClassifier()).Count(Function(f) f.intSize > 0) = 2, 20))
            Assert.DoesNotContain("EXCEPTION in subFaceRecognition", AppFixture.ftnLog().Substring(intLogStart))
            ' Train Photo: a name, then an image file; its face is saved and listed in
            ' TrainedLabels.xml.
            evtDone = ftnClickLater(frm.mnuTrainPhoto)
            subAnswer("Name", "Eileen")
            subAnswer("Select a Photo", ftnFace("astro.jpg"))
            Assert.True(evtDone.WaitOne(20000))
            Dim strPhoto As String = Path.GetFileName(Assert.Single(ftnTrainedFiles("face_eileen_*.jpg")))
            Using bmpFace As New Bitmap(Path.Combine(strTrained, strPhoto))
                Assert.Equal(New Size(100, 100), bmpFace.Size)
            End Using
            Dim xmlLabels As New Xml.XmlDocument()
            xmlLabels.Load(Path.Combine(strTrained, "TrainedLabels.xml"))
            Dim strEntries() As String = xmlLabels.SelectNodes("/Faces_For_Training/FACE").Cast(Of Xml.XmlNode).Select(Function(n) n("NAME").InnerText & " " & n("FILE").InnerText).ToArray()
            Assert.Equal(11, strEntries.Length)
            Assert.Contains("eileen " & strPhoto, strEntries)
            Assert.All(strWebcam, Sub(f) Assert.Contains("lionel " & Path.GetFileName(f), strEntries))
            ' Identify opens the trained faces folder (Mono's Process.Start takes the backslash of
            ' .\TrainedFaces as an escape).
            File.Delete("programs_started.txt")
            AppFixture.subOnUi(Sub() frm.mnuIdentify.PerformClick())
            Assert.True(AppFixture.ftnWaitFor(Function() File.Exists("programs_started.txt"), 10))
            Assert.Matches("^explorer\.exe \.\\?TrainedFaces", File.ReadAllText("programs_started.txt"))
            ' Once the training is loaded again, both are recognized.
            AppFixture.subOnUi(Sub() frm.retrain())
            Assert.Contains("Speech:  I see lionel", ftnWhoIsSeen())
            subCamera(ftnFrame("astro.jpg"))
            Assert.Contains("Speech:  I see eileen", ftnWhoIsSeen())
        Finally
            If boolEnableFaceRecognition Then AppFixture.subOnUi(Sub() frmTop.mnuFaceRecognition.PerformClick())
            subVideoOff()
            subClearTrained()
            boolTrained = False
            strPersonName = ""
        End Try
    End Sub

    <Fact>
    Public Sub TakePhotoSavesTheShownFrameUnderPhotos()
        Dim strPhotos As String = Path.Combine(Application.StartupPath, "Photos")
        Dim strBefore() As String = If(Directory.Exists(strPhotos), Directory.GetFiles(strPhotos), New String() {})
        Try
            subCamera(ftnFilled(Color.Green))
            subVideoOn()
            boolApiTakePhoto = True
            Assert.True(AppFixture.ftnWaitFor(Function() Not boolApiTakePhoto, 10))
            Dim strPhoto As String = Assert.Single(Directory.GetFiles(strPhotos).Except(strBefore))
            Assert.Matches("Photo_\d+\.bmp$", strPhoto)
            Using bmpPhoto As New Bitmap(strPhoto)
                Assert.Equal(New Size(ticCameraResolution.X, ticCameraResolution.Y), bmpPhoto.Size)
                Assert.Equal(Color.Green.ToArgb(), bmpPhoto.GetPixel(5, 5).ToArgb())
            End Using
            Assert.Contains("TakePhoto :  " & Path.GetFileName(strPhoto), AppFixture.ftnLog())
        Finally
            boolApiTakePhoto = False
            subVideoOff()
            If Directory.Exists(strPhotos) Then
                For Each strFile As String In Directory.GetFiles(strPhotos).Except(strBefore)
                    File.Delete(strFile)
                Next
            End If
        End Try
    End Sub

    Private Shared Function ftnCount(strText As String, strPart As String) As Integer
        Return (strText.Length - strText.Replace(strPart, "").Length) \ strPart.Length
    End Function

    Private Shared Function ftnFilled(colColor As Color) As Bitmap
        Dim bmpFrame As New Bitmap(64, 48)
        Using g As Graphics = Graphics.FromImage(bmpFrame)
            g.Clear(colColor)
        End Using
        Return bmpFrame
    End Function

End Class
