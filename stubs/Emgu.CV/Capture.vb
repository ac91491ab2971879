' Stands in for Emgu.CV's Capture (a camera): a stand-in camera that serves, one per QueryFrame and
' over and over, the image files of a folder. The folder is the appSettings key "CameraFolder"
' (default: "Camera" under the current folder), or CameraFolder when a test sets it. No image
' files there: no camera.

Namespace Emgu.CV

    Public Class Capture
        Implements IDisposable

        Private Shared strCameraFolder As String
        Private Shared ReadOnly strFrameExtensions() As String = {".jpg", ".jpeg", ".png", ".bmp"}

        Private strFolder As String
        Private intNextFrame As Integer
        Private intFrameWidth, intFrameHeight As Integer

        ''' <summary>The folder the stand-in camera reads; setting it overrides the appSettings key.</summary>
        Public Shared Property CameraFolder As String
            Get
                Dim strSetting As String = strCameraFolder
                If String.IsNullOrEmpty(strSetting) Then strSetting = Configuration.ConfigurationManager.AppSettings("CameraFolder")
                If String.IsNullOrEmpty(strSetting) Then strSetting = "Camera"
                Return Path.GetFullPath(ftnLocalPath(strSetting))
            End Get
            Set(ByVal value As String)
                strCameraFolder = value
            End Set
        End Property

        ''' <summary>The image files of a folder (default: CameraFolder) in name order; none if the folder is missing.</summary>
        Public Shared Function FrameFiles(Optional ByVal strFolderPath As String = Nothing) As String()
            If strFolderPath Is Nothing Then strFolderPath = CameraFolder
            If Not Directory.Exists(strFolderPath) Then Return New String() {}
            Return Directory.GetFiles(strFolderPath).Where(Function(f) strFrameExtensions.Contains(Path.GetExtension(f).ToLowerInvariant())) _
                                                   .OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
        End Function

        ''' <summary>Opens camera intCameraIndex. There is one camera, 0, and only while its folder holds images.</summary>
        Public Sub New(ByVal intCameraIndex As Integer)
            If intCameraIndex <> 0 OrElse FrameFiles().Length = 0 Then
                Throw New NullReferenceException("Unable to create capture from camera " & intCameraIndex)
            End If
            strFolder = CameraFolder
        End Sub

        ''' <summary>Asks the camera for a frame size; frames are then scaled to it once both width and height are set.</summary>
        Public Sub SetCaptureProperty(ByVal cpProperty As CvEnum.CAP_PROP, ByVal dblValue As Double)
            Select Case cpProperty
                Case CvEnum.CAP_PROP.CV_CAP_PROP_FRAME_WIDTH
                    intFrameWidth = CInt(dblValue)
                Case CvEnum.CAP_PROP.CV_CAP_PROP_FRAME_HEIGHT
                    intFrameHeight = CInt(dblValue)
            End Select
        End Sub

        ''' <summary>The next frame, or Nothing when the camera has none (closed, or its folder emptied).</summary>
        Public Function QueryFrame() As Image(Of Bgr, Byte)
            If strFolder Is Nothing Then Return Nothing
            Dim strFiles() As String = FrameFiles(strFolder)
            If strFiles.Length = 0 Then Return Nothing
            Dim imgFrame As New Image(Of Bgr, Byte)(strFiles(intNextFrame Mod strFiles.Length))
            intNextFrame = (intNextFrame + 1) Mod strFiles.Length
            If intFrameWidth > 0 AndAlso intFrameHeight > 0 AndAlso (imgFrame.Width <> intFrameWidth OrElse imgFrame.Height <> intFrameHeight) Then
                imgFrame = imgFrame.Resize(intFrameWidth, intFrameHeight, 1)
            End If
            Return imgFrame
        End Function

        ''' <summary>Closes the camera.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            strFolder = Nothing
        End Sub

    End Class

End Namespace
