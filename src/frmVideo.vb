' Runs a camera through Emgu CV and shows its frames in this form, with DirectShow supplying the
' camera names and their resolutions. On load the camera list is filled, the saved camera and size
' are applied, training data is loaded and a Capture is opened, after which a timer tick pulls
' frames, runs face recognition on them when enabled, shows them, and saves one as a photo on
' request. State is shared through flags and settings that this class does not declare, such as
' boolEnableVideo, boolEnableFaceRecognition, intVideoSource and ticCameraResolution. Menu
' handlers change these settings, then reopen the capture or rewrite the menu text. Order matters:
' the camera combo must be filled before intVideoSource indexes it, and subStopCapture must detach
' the tick handler and dispose the old Capture before a new one is built.
Imports Kinect = Microsoft.Kinect
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Util
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports DirectShowLib

Namespace TorreRio
Public Class frmVideo

    ' ******************************************************************
    Dim grabber As Capture
    ''' <summary>
    ''' Guards FrameGrabber so that a tick arriving while a frame is still being handled does no
    ''' work; it is cleared at the end of a frame and in the exception path.
    ''' </summary>
    Private boolFrameGrabberIsBusy As Boolean = False 'Flag to determine if FrameGrabber functions is still running

    ''' <summary>
    ''' Tick counter that FrameGrabber uses to handle only every second tick.
    ''' </summary>
    Dim intCount As Integer = 0
    ''' <summary>
    ''' Latest frame as a Bitmap; the same object is shown in picVideo and saved for photos, and it
    ''' is disposed only when the next frame replaces it.
    ''' </summary>
    Private bmpFrameGrab As Bitmap
    ''' <summary>
    ''' Lets subVideoStart re-run itself on the form's thread when it is called from another thread.
    ''' </summary>
    Public Delegate Sub DelegateVideoStart()
    ''' <summary>
    ''' Set while the training loop runs, so a second thread started by toggling recognition returns
    ''' at once.
    ''' </summary>
    Dim boolThreadTrainWebCamActive As Boolean = False

#Region "Start and exit Subs"
    ' ******************************************************************
    Public Sub subVideoStart() Handles MyBase.Load
        Try
            ' Off the UI thread, the call is marshalled to the form's thread, and that call does
            ' the setup.
            If (Me.InvokeRequired) Then
                Dim d As New DelegateVideoStart(AddressOf subVideoStart)
                Me.Invoke(d, New Object() {})
            ElseIf Not boolVideoStarted Then
                ' The form is only visible while video or face recognition is enabled.
                Me.Visible = (boolEnableFaceRecognition Or boolEnableVideo)
                timerFrameCapture.Enabled = True
                strStatusDriving = "Starting Video  "

                ' Fills the camera list and the resolution list of the camera at intVideoSource;
                ' an out-of-range index leaves the resolution list unfilled.
                Call subPopulateCameraList()

                ' A saved camera that is gone falls back to the first; its sizes are listed then.
                If intVideoSource >= mnuVidSelectComboBox.Items.Count Then
                    intVideoSource = 0
                    Call subPopulateCameraList()
                End If

                If mnuVidSelectComboBox.Items(intVideoSource) IsNot Nothing Then
                    mnuVidSelectComboBox.SelectedIndex = intVideoSource

                    ' Needs the combo to be filled, because it reads Items(intVideoSource).
                    Call subConfigureMenu()

                    ' Training data is loaded only once; later starts reuse the result.
                    If boolTrained = False Then
                        boolTrained = ftnFaceRecognitionLoad()
                    End If
                    If (boolTrained = True) And boolEnableFaceRecognition Then
                        message_bar1.Text = "Training Data loaded"
                    ElseIf boolEnableFaceRecognition Then
                        message_bar1.Text = "No training data found, please train program using Train menu option"
                    End If
                    If (boolEnableFaceRecognition Or boolEnableVideo) Then
                        Call subInitializeCapture()
                    Else
                        Call subStopCapture()
                    End If

                    ' Later loads skip setup until subVideoExit clears this flag.
                    boolVideoStarted = True

                ElseIf mnuVidSelectComboBox.Items(intVideoSource) Is Nothing Then
                    message_bar1.Text = "Please select a camera"
                End If
            End If

        Catch ex As Exception
            ' This is also reached when there is no camera, because indexing Items out of range
            ' throws.
            message_bar1.Text = "Please select a camera"
            frmDebug.subWriteLogs(" EXCEPTION in subVideoStart :  " & ex.ToString)
        End Try
    End Sub

    ' ******************************************************************
    Public Sub exitToolStripMenuItem_Click() Handles exitToolStripMenuItem4.Click
        ' Closing the form raises FormClosing, which runs subVideoExit.
        Me.Close()
    End Sub

    ' ******************************************************************
    Public Sub subVideoExit() Handles MyBase.FormClosing
        Try
            ' With both flags off, FrameGrabber and the training loop stop at their next check.
            boolEnableFaceRecognition = False
            boolEnableVideo = False

            frmTorreRioTop.mnuFaceRecognition.Checked = False
            frmTorreRioTop.mnuVideo.Checked = False

            Call subStopCapture()

            ' Removes the face images named as unidentified; the path is relative, so it depends
            ' on the current directory.
            For Each f As String In My.Computer.FileSystem.GetFiles(".\TrainedFaces\",
                        FileIO.SearchOption.SearchTopLevelOnly, "*unidentified*.*")
                My.Computer.FileSystem.DeleteFile(f)
            Next

            boolVideoStarted = False
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subVideoExit :  " & ex.ToString)
        End Try
    End Sub
#End Region

#Region "Configuration"
    Private Sub mnuVidSelectComboBox_Click(sender As Object, e As EventArgs) Handles mnuVidSelectComboBox.Click
        Try
            ' Empties the list before a refill, so a click never leaves old entries.
            mnuVidSelectComboBox.Items.Clear()
            Call subPopulateCameraList()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuVidSelectComboBox_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub VidSelectComboBox1_Change(sender As Object, e As EventArgs) Handles mnuVidSelectComboBox.TextChanged
        Try
            ' Code that sets Text also raises TextChanged, for example in this handler and in
            ' subConfigureMenu, so only a focused, user-made selection goes on, and only while
            ' video or recognition is on.
            If (mnuVidSelectComboBox.Focused And mnuVidSelectComboBox.SelectedIndex >= 0 And (boolEnableFaceRecognition Or boolEnableVideo)) Then
                intVideoSource = Val(mnuVidSelectComboBox.SelectedIndex)
                ' Refills the lists so the resolutions match the newly chosen camera.
                Call subPopulateCameraList()
                mnuVidSelectComboBox.Text = "Video Device : " & mnuVidSelectComboBox.Items(intVideoSource).ToString
                message_bar1.Text = "Video Device : " & mnuVidSelectComboBox.Items(intVideoSource).ToString
                boolSettingsChanged = True

                Call subInitializeCapture()
                mnuCamera1.HideDropDown()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in VidSelectComboBox1_Change :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuResolutionSelectComboBox_Click(sender As Object, e As EventArgs) Handles mnuResolutionSelectComboBox.TextChanged
        Try

            If mnuResolutionSelectComboBox.Focused Then
                Dim intSelectedResolution As Integer = Val(mnuResolutionSelectComboBox.SelectedIndex)
                Dim XandY() As String

                If (mnuResolutionSelectComboBox.Items(intSelectedResolution) IsNot Nothing) Then
                    ' Items have the form "WxH", so "640x480" splits into "640" and "480";
                    ' Convert.ToInt16 accepts values only up to 32767.
                    XandY = CStr(mnuResolutionSelectComboBox.Items(intSelectedResolution)).Split("x"c)
                    ticCameraResolution.X = Convert.ToInt16(XandY(0))
                    ticCameraResolution.Y = Convert.ToInt16(XandY(1))
                    ' Reopens the camera so the new size takes effect.
                    Call subInitializeCapture()
                    boolSettingsChanged = True
                    Call subConfigureMenu()
                    ' Opens the menu again after the selection has closed it.
                    mnuCamera1.ShowDropDown()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuResolutionSelectComboBox_Click :  " & ex.ToString)
        End Try
    End Sub

#End Region


#Region "Capture"
    Public Sub subPopulateCameraList()
        Try
            Dim arrVidDevices() As DsDevice
            Dim intCamNumber As Integer
            Dim listResolutions As List(Of String)

            ' Find all available video devices
            arrVidDevices = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice)
            intCamNumber = 0
            ' The load handler also runs when a caller shows the form, so the list is refilled,
            ' not added to.
            mnuVidSelectComboBox.Items.Clear()
            For Each d As DsDevice In arrVidDevices
                ' The key is the device's position in the DirectShow list, and intVideoSource
                ' refers to that position; KeyValuePair's ToString shows entries as "[0, name]".
                mnuVidSelectComboBox.Items.Add(New KeyValuePair(Of Integer, String)(intCamNumber, d.Name))
                intCamNumber += 1
            Next

            'Find resolution settings available
            listResolutions = ftnGetAllAvailableResolution(arrVidDevices((intVideoSource)))

            mnuResolutionSelectComboBox.Items.Clear()
            For Each resolution As String In listResolutions
                mnuResolutionSelectComboBox.Items.Add(resolution)
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subPopulateCameraList :  " & ex.ToString)
        End Try
    End Sub

    ' ******************************************************************
    Public Sub subInitializeCapture()
        Try
            Dim intCaptureInitDelay As Integer

            ' Stop video capture
            subStopCapture()

            ' Initialize Video
            If boolEnableFaceRecognition Or boolEnableVideo And
                        mnuVidSelectComboBox.Items(intVideoSource) IsNot Nothing Then
                ' Initialize the Camera
                grabber = New Capture(intVideoSource)
                intCaptureInitDelay = 25
                Call subWait_ms(intCaptureInitDelay)
                grabber.QueryFrame()
                intCaptureInitDelay = 25
                Call subWait_ms(intCaptureInitDelay)
                grabber.SetCaptureProperty(CAP_PROP.CV_CAP_PROP_FRAME_HEIGHT, ticCameraResolution.Y)
                intCaptureInitDelay = 25
                Call subWait_ms(intCaptureInitDelay)
                grabber.SetCaptureProperty(CAP_PROP.CV_CAP_PROP_FRAME_WIDTH, ticCameraResolution.X)
                intCaptureInitDelay = 25
                Call subWait_ms(intCaptureInitDelay)
                grabber.QueryFrame()
                ' subStopCapture always removes the handler first, so it is attached once per open
                ' capture.
                AddHandler timerFrameCapture.Tick, AddressOf FrameGrabber
                timerFrameCapture.Enabled = True
            ElseIf mnuVidSelectComboBox.Items(intVideoSource) Is Nothing Then
                message_bar1.Text = "Please select a camera"
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subInitializeCapture :  " & ex.ToString)
        End Try
    End Sub

    ' ******************************************************************
    Private Sub subStopCapture()
        'Dispose of Capture 
        RemoveHandler timerFrameCapture.Tick, AddressOf FrameGrabber
        ' The handler is detached and the timer stopped before the Capture is disposed, so no tick
        ' queries a disposed grabber.
        timerFrameCapture.Enabled = False
        Call subWait_ms(100)
        If grabber IsNot Nothing Then grabber.Dispose()
    End Sub

#End Region

    ' ******************************************************************
    Public Sub FrameGrabber(sender As Object, e As EventArgs)
        Try
            ' Runs only while video is enabled, after startup, and when no frame is in progress;
            ' recognition alone does not pull frames.
            If (boolEnableVideo And boolVideoStarted And (Not boolFrameGrabberIsBusy)) Then
                intCount += 1
                ' Example: tick one raises the count to 1 and is skipped; tick two raises it to 2,
                ' and the frame is handled and the count reset to 0.
                If intCount >= 2 Then 'Skip every other pass through
                    boolFrameGrabberIsBusy = True
                    intCount = 0
                    ' A Nothing frame skips recognition and then fails at ToBitmap, which reaches
                    ' the handler below that reopens the camera.
                    Dim frame As Image(Of Bgr, Byte) = grabber.QueryFrame()

                    'Process Face Recognition
                    If (boolEnableFaceRecognition And Not (frame Is Nothing) And Not tmiMoveInfo.boolBotIsMoving And Not boolLocalizationInProgress) Then Call subFaceRecognition(frame)
                    ' Shown after recognition, which hands back the frame with the faces boxed and
                    ' named.
                    bmpFrameGrab = frame.ToBitmap()
                    frame.Dispose()
                    ' The frame shown before is freed once the new one takes its place.
                    If picVideo.Image IsNot Nothing Then picVideo.Image.Dispose()
                    picVideo.Image = bmpFrameGrab
                    Me.Refresh()
                    'Save a Bitmap file if required
                    If boolApiTakePhoto Then
                        boolApiTakePhoto = False

                        Dim rand = New Random()
                        ' Names use a random number; the loop below draws again until a name is
                        ' unused, unless shutdown starts.
                        Dim strFilePath As String = "Photo_" & rand.Next().ToString & ".bmp"
                        'ensure directory exists. 
                        If Not System.IO.Directory.Exists(Application.StartupPath & "/Photos/") Then
                            System.IO.Directory.CreateDirectory(Application.StartupPath & "/Photos/")
                        End If
                        'make sure the file doesn't exist
                        While System.IO.File.Exists(Application.StartupPath & "/Photos/" & strFilePath) And Not boolShutDown
                            strFilePath = "Photo_" & rand.Next().ToString & ".bmp"
                        End While
                        Call bmpFrameGrab.Save(Application.StartupPath & "/Photos/" & strFilePath)
                        Call subSpeak("play phrase click")
                        frmDebug.subWriteLogs(" TakePhoto :  " & strFilePath)
                    End If

                    boolFrameGrabberIsBusy = False
                End If
            ElseIf boolFrameGrabberIsBusy Then
                ' A tick that finds a frame still in progress restarts the skip count.
                intCount = 0
            End If
        Catch ex As Exception
            ' Any failure reopens the camera and clears the busy flag, so the next tick can try
            ' again.
            Call subInitializeCapture()
            boolFrameGrabberIsBusy = False
            frmDebug.subWriteLogs(" EXCEPTION in FrameGrabber :  " & ex.ToString)
        End Try
    End Sub

#Region "Face Recognition Menu click options"

    ' ******************************************************************
    Private Sub FieldOfViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFOV.Click
        Try
            Dim strFoV As String
            Dim sngCameraDiagDegrees As Single

            ' The stored value is horizontal; the diagonal shown is sqrt(h² + (h·Y/X)²), for
            ' example h = 60 at 640x480 gives 60·480/640 = 45 and sqrt(3600 + 2025) = 75.
            sngCameraDiagDegrees = Math.Sqrt((sngCameraFOV ^ 2) + ((sngCameraFOV * ticCameraResolution.Y / ticCameraResolution.X) ^ 2))
            strFoV = InputBox("Enter Camera Diagonal Field Of View ", "Camera FOV", Str(sngCameraDiagDegrees))
            If strFoV <> "" And IsNumeric(strFoV) Then
                ' Converts the entered diagonal back to horizontal: 75·640/sqrt(640² + 480²) =
                ' 75·640/800 = 60.
                sngCameraFOV = CSng(strFoV) * ticCameraResolution.X / Math.Sqrt((ticCameraResolution.X ^ 2) + (ticCameraResolution.Y ^ 2))
            End If
            ' Marked as changed even when the input was cancelled or was not numeric.
            boolSettingsChanged = True
            Call subConfigureMenu()
            mnuCamera1.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in FieldOfViewToolStripMenuItem_Click :  " & ex.ToString)
        End Try
    End Sub

    ' ******************************************************************
    Private Sub mnuEnableFaceRecognition_Click(sender As Object, e As EventArgs) Handles mnuEnableFaceRecognition.Click
        Try
            ' Each time recognition is turned on a new training thread starts;
            ' boolThreadTrainWebCamActive makes any extra one return at once.
            boolEnableFaceRecognition = Not boolEnableFaceRecognition
            mnuEnableFaceRecognition.Checked = boolEnableFaceRecognition
            If boolEnableFaceRecognition Then
                Dim thrTrainWebCam As System.Threading.Thread
                thrTrainWebCam = New System.Threading.Thread(AddressOf subThreadTrainWebCam)
                thrTrainWebCam.Start()
            End If
            frmDebug.subWriteLogs(" mnuEnableFaceRecognition_Click :  END " & strPersonName & " " & boolShutDown & "  " & boolEnableFaceRecognition & boolLocalizationInProgress)
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In mnuEnableFaceRecognition_Click :  " & ex.ToString)
        End Try
    End Sub

    ' ******************************************************************
    Public Sub subThreadTrainWebCam()
        Try
            If boolThreadTrainWebCamActive = False Then
                boolThreadTrainWebCamActive = True
                ' Resetting the name makes the loop start training right away.
                strPersonName = "unidentified"
                ' Loops until shutdown, recognition off, driving or localization; it trains one
                ' pass while the name is "unidentified" and otherwise checks once a second.
                While (Not boolShutDown And boolEnableFaceRecognition = True And boolDrivingToDestination = False And boolLocalizationInProgress = False)
                    If (strPersonName = "unidentified") Then
                        Call subTrainWebcam(1)
                    Else
                        Thread.Sleep(1000)
                    End If
                End While
                boolThreadTrainWebCamActive = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION In mnuEnableFaceRecognition_Click :  " & ex.ToString)
            boolThreadTrainWebCamActive = False
        End Try
    End Sub

    ' ******************************************************************
    Private Sub mnuTrainPhoto_Click(sender As Object, e As EventArgs) Handles mnuTrainPhoto.Click
        ' Names are stored in lower case, and the current name is offered as the default.
        strPersonName = LCase(InputBox("What is the person's name ", "Name", strPersonName))
        Call subTrainPhoto()
    End Sub

    ' ******************************************************************
    Private Sub mnuTrainWebcam_Click(sender As Object, e As EventArgs) Handles mnuTrainWebcam.Click
        strPersonName = LCase(InputBox("What is the person's name ", "Name", strPersonName))
        ' Passes 10 where the background training loop passes 1.
        Call subTrainWebcam(10)
    End Sub

    ' ******************************************************************
    Public Function ftnGetAllAvailableResolution(ByVal vidDev As DsDevice) As List(Of String)
        Try
            Dim sourceFilter As IBaseFilter = Nothing
            Dim myGraph As IFilterGraph2 = New FilterGraph()
            Dim pinCheck As IPin
            Dim highestBitCount As Integer = 0
            Dim listResolution As List(Of String) = New List(Of String)
            Dim VIH As VideoInfoHeader
            Dim enumMedia As IEnumMediaTypes
            Dim mediaTypes(0) As AMMediaType
            Dim p As IntPtr = IntPtr.Zero

            VIH = New VideoInfoHeader()

            'Find Capture Output Pin of Video Input Device Filter
            myGraph.AddSourceFilterForMoniker(vidDev.Mon, Nothing, vidDev.Name, sourceFilter)
            ' Takes the first capture-category output pin of the device's source filter.
            pinCheck = DsFindPin.ByCategory(sourceFilter, PinCategory.Capture, 0)

            'Iterate pin to AM_MEDIA_TYPE with Capture Pin
            pinCheck.EnumMediaTypes(enumMedia)

            ' Fetches one media type per call; mediaTypes(0) is Nothing once the list ends, which
            ' ends the loop.
            enumMedia.Next(1, mediaTypes, p)

            While (Not mediaTypes(0) Is Nothing And Not boolShutDown)
                Marshal.PtrToStructure(mediaTypes(0).formatPtr, VIH)

                ' Only formats with the highest bit depth seen so far are kept. A deeper format
                ' clears what was collected and starts the list again.
                If VIH.BmiHeader.Size <> 0 AndAlso VIH.BmiHeader.BitCount <> 0 Then
                    ' Example: the formats 640x480/16, 320x240/24, 640x480/24 and 160x120/16 leave
                    ' ["320x240", "640x480"].
                    If VIH.BmiHeader.BitCount > highestBitCount Then
                        listResolution.Clear()
                        highestBitCount = VIH.BmiHeader.BitCount
                    End If
                    If VIH.BmiHeader.BitCount = highestBitCount Then
                        listResolution.Add(VIH.BmiHeader.Width & "x" & VIH.BmiHeader.Height)
                    End If
                End If

                enumMedia.Next(1, mediaTypes, p)
            End While

            ' A size that appears in several formats of the same depth is listed more than once.
            Return listResolution
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnGetAllAvailableResolution :  " & ex.ToString)
            ' On failure an empty list is returned, so the resolution combo ends up empty.
            Return New List(Of String)
        End Try
    End Function

    ' ******************************************************************
    Private Sub mnuCameraOffsetDegrees_Click(sender As Object, e As EventArgs) Handles mnuCameraOffsetDegrees.Click
        Try
            Dim strAngle As String

            strAngle = InputBox("Enter Camera Offset in degrees ", "Camera Offset", Str(sngCameraOffsetDegrees))
            ' Empty or non-numeric input keeps the old offset.
            If strAngle <> "" And IsNumeric(strAngle) Then
                sngCameraOffsetDegrees = CSng(strAngle)
            End If
            boolSettingsChanged = True
            Call subConfigureMenu()
            mnuCamera1.ShowDropDown()

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuCameraOffsetDegrees_Click :  " & ex.ToString)
        End Try
    End Sub

    ' ******************************************************************
    Private Sub subConfigureMenu()
        Try
            ' An index out of range throws here, so the later menu texts are left as they were.
            mnuVidSelectComboBox.Text = mnuVidSelectComboBox.Items(intVideoSource).ToString
            ' Str puts a leading space before positive numbers, so this reads " 640x 480", not the
            ' "640x480" form of the list items.
            mnuResolutionSelectComboBox.Text = Str(ticCameraResolution.X) & "x" & Str(ticCameraResolution.Y)
            ' Shows the diagonal FOV, using the formula from the FOV dialog: 60·800/640 = 75.
            mnuFOV.Text = "Camera FOV                 (" & FormatNumber(sngCameraFOV * Math.Sqrt((ticCameraResolution.X ^ 2) + (ticCameraResolution.Y ^ 2)) / ticCameraResolution.X, 1) & ")"
            mnuCameraOffsetDegrees.Text = "Camera Offset Degrees   (" & sngCameraOffsetDegrees & ")"
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subConfigureMenu :  " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the trained faces again, so faces trained since are recognized.
    ''' </summary>
    Public Sub retrain()
        ' A failed load sets boolTrained to False.
        boolTrained = ftnFaceRecognitionLoad()
    End Sub

    Private Sub mnuIdentify_Click(sender As Object, e As EventArgs) Handles mnuIdentify.Click
        Try
            ' Opens the face folder relative to the current directory in Explorer.
            System.Diagnostics.Process.Start("explorer.exe", ".\TrainedFaces")
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in mnuIdentify_Click :  " & ex.ToString)
        End Try
    End Sub

#End Region

End Class
End Namespace
