' Stands in for Emgu.CV's EigenObjectRecognizer: eigenfaces (PCA of the training images) with the
' nearest training image as the answer, handed on to OpenCvSharp's face module.

Namespace Emgu.CV

    Public Class EigenObjectRecognizer

        Private efrRecognizer As EigenFaceRecognizer
        Private strLabels() As String

        Shared Sub New()
            subLoadNativeLibraries()
        End Sub

        ''' <summary>
        ''' Trains on images (all the same size) with one label each. termCrit.max_iter caps the number
        ''' of eigen images (0: all of them). A face whose distance in eigen space to the nearest training
        ''' image is over dblEigenDistanceThreshold is not recognized (0 or less: no limit).
        ''' </summary>
        Public Sub New(ByVal imgImages() As Image(Of Gray, Byte), ByVal strImageLabels() As String,
                       ByVal dblEigenDistanceThreshold As Double, ByRef termCrit As MCvTermCriteria)
            strLabels = strImageLabels
            efrRecognizer = EigenFaceRecognizer.Create(Math.Max(termCrit.max_iter, 0),
                                                       If(dblEigenDistanceThreshold > 0, dblEigenDistanceThreshold, Double.MaxValue))
            ' Each training image is its own class: the answer is the label of the nearest image.
            efrRecognizer.Train(imgImages.Select(Function(img) img.matImage), Enumerable.Range(0, imgImages.Length))
        End Sub

        ''' <summary>The label of the nearest training image, or "" when none is near enough.</summary>
        Public Function Recognize(ByVal imgImage As Image(Of Gray, Byte)) As String
            Dim intIndex As Integer = efrRecognizer.Predict(imgImage.matImage)
            If intIndex < 0 Then Return ""
            Return strLabels(intIndex)
        End Function

    End Class

End Namespace
