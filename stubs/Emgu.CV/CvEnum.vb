' Stands in for Emgu.CV's enumerations (Emgu.CV.CvEnum): only the values the program names. The
' numbers are OpenCV's own, so they pass straight on to OpenCvSharp.
Namespace Emgu.CV.CvEnum

    ''' <summary>Camera properties that Capture.SetCaptureProperty sets.</summary>
    Public Enum CAP_PROP
        CV_CAP_PROP_FRAME_WIDTH = 3
        CV_CAP_PROP_FRAME_HEIGHT = 4
    End Enum

    ''' <summary>Fonts for Image.Draw(String, ...).</summary>
    Public Enum FONT
        CV_FONT_HERSHEY_COMPLEX = 3
    End Enum

    ''' <summary>Flags for Image.DetectHaarCascade.</summary>
    Public Enum HAAR_DETECTION_TYPE
        DO_CANNY_PRUNING = 1
    End Enum

End Namespace
