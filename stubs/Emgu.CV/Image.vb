' Stands in for Emgu.CV's Image(Of TColor, TDepth): an OpenCV picture of Byte pixels whose colour
' type (Gray, Bgr) gives the channels. Each operation is handed on to OpenCvSharp; files and
' bitmaps go through GDI+.

Namespace Emgu.CV

    Public Class Image(Of TColor As {Structure, IColor}, TDepth As New)

        ''' <summary>The pixels: 8-bit, one channel per component of TColor.</summary>
        Friend matImage As Mat

        Shared Sub New()
            subLoadNativeLibraries()
        End Sub

        Friend Sub New(ByVal matPixels As Mat)
            matImage = matPixels
        End Sub

        ''' <summary>Reads an image file (any format GDI+ reads), converted to this colour type.</summary>
        Public Sub New(ByVal strFileName As String)
            Dim strPath As String = ftnLocalPath(strFileName)
            If Not File.Exists(strPath) Then Throw New FileNotFoundException("Unable to load image from file " & strFileName, strFileName)
            Using bmpFile As New Drawing.Bitmap(strPath)
                matImage = ftnFromBitmap(bmpFile)
            End Using
        End Sub

        ''' <summary>Copies a bitmap (any pixel format), converted to this colour type.</summary>
        Public Sub New(ByVal bmpSource As Drawing.Bitmap)
            matImage = ftnFromBitmap(bmpSource)
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return matImage.Cols
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return matImage.Rows
            End Get
        End Property

        ''' <summary>A new image of another colour type.</summary>
        Public Function Convert(Of TOtherColor As {Structure, IColor}, TOtherDepth As New)() As Image(Of TOtherColor, TOtherDepth)
            Dim intTo As Integer = New TOtherColor().Dimension
            Dim matOut As New Mat()
            If intTo = ftnChannels() Then
                matImage.CopyTo(matOut)
            ElseIf intTo = 1 Then
                Cv2.CvtColor(matImage, matOut, ColorConversionCodes.BGR2GRAY)
            Else
                Cv2.CvtColor(matImage, matOut, ColorConversionCodes.GRAY2BGR)
            End If
            Return New Image(Of TOtherColor, TOtherDepth)(matOut)
        End Function

        ''' <summary>A scaled copy; intInterpolation is OpenCV's code (0 nearest, 1 linear, 2 cubic, 3 area).</summary>
        Public Function Resize(ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal intInterpolation As Integer) As Image(Of TColor, TDepth)
            Dim matOut As New Mat()
            Cv2.Resize(matImage, matOut, New OpenCvSharp.Size(intWidth, intHeight), 0, 0, CType(intInterpolation, InterpolationFlags))
            Return New Image(Of TColor, TDepth)(matOut)
        End Function

        ''' <summary>A copy of the part of the image inside recArea.</summary>
        Public Function Copy(ByVal recArea As Drawing.Rectangle) As Image(Of TColor, TDepth)
            Using matPart As New Mat(matImage, New Rect(recArea.X, recArea.Y, recArea.Width, recArea.Height))
                Return New Image(Of TColor, TDepth)(matPart.Clone())
            End Using
        End Function

        ''' <summary>Equalizes the histogram of the (gray) image in place.</summary>
        Public Sub _EqualizeHist()
            Cv2.EqualizeHist(matImage, matImage)
        End Sub

        ''' <summary>Draws the outline of a rectangle.</summary>
        Public Sub Draw(ByVal recArea As Drawing.Rectangle, ByVal colColor As TColor, ByVal intThickness As Integer)
            Cv2.Rectangle(matImage, New Rect(recArea.X, recArea.Y, recArea.Width, recArea.Height), ftnScalar(colColor), intThickness)
        End Sub

        ''' <summary>Writes text whose baseline starts at ptBottomLeft; an empty text draws nothing.</summary>
        Public Sub Draw(ByVal strMessage As String, ByRef fntFont As [Structure].MCvFont, ByVal ptBottomLeft As Drawing.Point, ByVal colColor As TColor)
            If strMessage <> "" Then Cv2.PutText(matImage, strMessage, New OpenCvSharp.Point(ptBottomLeft.X, ptBottomLeft.Y), CType(fntFont.font_face, HersheyFonts),
                        fntFont.hscale, ftnScalar(colColor), fntFont.thickness)
        End Sub

        ''' <summary>Finds objects with a Haar cascade; one array of detections per channel.</summary>
        Public Function DetectHaarCascade(ByVal hcCascade As HaarCascade, ByVal dblScaleFactor As Double, ByVal intMinNeighbors As Integer,
                                          ByVal hdtFlag As CvEnum.HAAR_DETECTION_TYPE, ByVal szMinSize As Drawing.Size) As [Structure].MCvAvgComp()()
            Dim arrResult(ftnChannels() - 1)() As [Structure].MCvAvgComp
            Dim matChannels() As Mat = Cv2.Split(matImage)
            For intChannel As Integer = 0 To matChannels.Length - 1
                Dim arrRects() As Rect = hcCascade.ccClassifier.DetectMultiScale(matChannels(intChannel), dblScaleFactor, intMinNeighbors,
                                            CType(hdtFlag, HaarDetectionTypes), New OpenCvSharp.Size(szMinSize.Width, szMinSize.Height))
                arrResult(intChannel) = arrRects.Select(Function(r) New [Structure].MCvAvgComp With {
                                            .rect = New Drawing.Rectangle(r.X, r.Y, r.Width, r.Height)}).ToArray()
                matChannels(intChannel).Dispose()
            Next
            Return arrResult
        End Function

        Public Function PyrDown() As Image(Of TColor, TDepth)
            Dim matOut As New Mat()
            Cv2.PyrDown(matImage, matOut)
            Return New Image(Of TColor, TDepth)(matOut)
        End Function

        Public Function PyrUp() As Image(Of TColor, TDepth)
            Dim matOut As New Mat()
            Cv2.PyrUp(matImage, matOut)
            Return New Image(Of TColor, TDepth)(matOut)
        End Function

        ''' <summary>Gaussian blur with a square kernel of intKernelSize pixels.</summary>
        Public Function SmoothGaussian(ByVal intKernelSize As Integer) As Image(Of TColor, TDepth)
            Dim matOut As New Mat()
            Cv2.GaussianBlur(matImage, matOut, New OpenCvSharp.Size(intKernelSize, intKernelSize), 0)
            Return New Image(Of TColor, TDepth)(matOut)
        End Function

        ''' <summary>Pixels above colThreshold become colMaxValue, the others 0.</summary>
        Public Function ThresholdBinary(ByVal colThreshold As TColor, ByVal colMaxValue As TColor) As Image(Of TColor, TDepth)
            Dim matOut As New Mat()
            Cv2.Threshold(matImage, matOut, colThreshold.Values(0), colMaxValue.Values(0), ThresholdTypes.Binary)
            Return New Image(Of TColor, TDepth)(matOut)
        End Function

        ''' <summary>Canny edges (255 on an edge, 0 elsewhere).</summary>
        Public Function Canny(ByVal colThreshold As TColor, ByVal colThresholdLinking As TColor) As Image(Of [Structure].Gray, TDepth)
            Dim matOut As New Mat()
            Cv2.Canny(matImage, matOut, colThreshold.Values(0), colThresholdLinking.Values(0))
            Return New Image(Of [Structure].Gray, TDepth)(matOut)
        End Function

        ''' <summary>The inverted image (each byte becomes 255 minus itself).</summary>
        Public Function [Not]() As Image(Of TColor, TDepth)
            Dim matOut As New Mat()
            Cv2.BitwiseNot(matImage, matOut)
            Return New Image(Of TColor, TDepth)(matOut)
        End Function

        ''' <summary>Frees the pixels.</summary>
        Public Sub Dispose()
            matImage.Dispose()
        End Sub

        ''' <summary>A 24-bit colour bitmap of the image (gray images come out with equal channels).</summary>
        Public Function ToBitmap() As Drawing.Bitmap
            Dim bmpOut As New Drawing.Bitmap(Width, Height, PixelFormat.Format24bppRgb)
            Dim bdData As BitmapData = bmpOut.LockBits(New Drawing.Rectangle(0, 0, Width, Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Try
                Using matWrap As Mat = Mat.FromPixelData(Height, Width, MatType.CV_8UC3, bdData.Scan0, bdData.Stride)
                    If ftnChannels() = 1 Then
                        Cv2.CvtColor(matImage, matWrap, ColorConversionCodes.GRAY2BGR)
                    Else
                        matImage.CopyTo(matWrap)
                    End If
                End Using
            Finally
                bmpOut.UnlockBits(bdData)
            End Try
            Return bmpOut
        End Function

        Private Function ftnChannels() As Integer
            Return New TColor().Dimension
        End Function

        Private Function ftnFromBitmap(ByVal bmpSource As Drawing.Bitmap) As Mat
            Dim intW As Integer = bmpSource.Width, intH As Integer = bmpSource.Height
            Dim matOut As New Mat()
            Using bmp24 As New Drawing.Bitmap(intW, intH, PixelFormat.Format24bppRgb)
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp24)
                    g.DrawImage(bmpSource, New Drawing.Rectangle(0, 0, intW, intH))
                End Using
                Dim bdData As BitmapData = bmp24.LockBits(New Drawing.Rectangle(0, 0, intW, intH), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                Try
                    ' GDI+'s 24-bit rows are blue, green, red: OpenCV's order.
                    Using matWrap As Mat = Mat.FromPixelData(intH, intW, MatType.CV_8UC3, bdData.Scan0, bdData.Stride)
                        If ftnChannels() = 1 Then
                            Cv2.CvtColor(matWrap, matOut, ColorConversionCodes.BGR2GRAY)
                        Else
                            matWrap.CopyTo(matOut)
                        End If
                    End Using
                Finally
                    bmp24.UnlockBits(bdData)
                End Try
            End Using
            Return matOut
        End Function

        Private Shared Function ftnScalar(ByVal colColor As TColor) As Scalar
            Dim dblV() As Double = colColor.Values
            Return New Scalar(dblV(0), If(dblV.Length > 1, dblV(1), 0), If(dblV.Length > 2, dblV(2), 0))
        End Function

    End Class

    Friend Module modNative
        ''' <summary>The program writes Windows paths (backslashes); GDI+ and OpenCV need this system's separator.</summary>
        Friend Function ftnLocalPath(ByVal strPath As String) As String
            If Path.DirectorySeparatorChar = "/"c Then Return strPath.Replace("\"c, "/"c)
            Return strPath
        End Function

        <Runtime.InteropServices.DllImport("libdl.so.2")>
        Private Function dlopen(ByVal strFile As String, ByVal intMode As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' Called before any OpenCV work. OpenCvSharpExtern carries its own libjpeg and libpng and
        ''' exports them, and Mono loads native libraries globally, so the one loaded first answers
        ''' both: libgdiplus is loaded before it here, and image files are read and written only
        ''' through GDI+, never by OpenCV. A test runner may run a shadow copy of this assembly, away
        ''' from the native library beside the original: it is loaded from there, and Mono then
        ''' finds it by name.
        ''' </summary>
        Friend Sub subLoadNativeLibraries()
            Using bmpAny As New Drawing.Bitmap(1, 1)
            End Using
            If Path.DirectorySeparatorChar <> "/"c Then Exit Sub
            Dim strNative As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(modNative).Assembly.CodeBase).LocalPath), "libOpenCvSharpExtern.so")
            If File.Exists(strNative) Then dlopen(strNative, &H102) ' RTLD_NOW | RTLD_GLOBAL
        End Sub
    End Module

End Namespace
