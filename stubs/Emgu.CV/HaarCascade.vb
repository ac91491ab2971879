' Stands in for Emgu.CV's HaarCascade: a trained object detector read from an OpenCV cascade XML
' file, handed on to OpenCvSharp's CascadeClassifier.
Namespace Emgu.CV

    Public Class HaarCascade

        ''' <summary>Debian's opencv-data package keeps OpenCV's trained cascades here.</summary>
        Private Const strSystemCascades As String = "/usr/share/opencv4/haarcascades"

        Friend ccClassifier As CascadeClassifier

        Shared Sub New()
            subLoadNativeLibraries()
        End Sub

        ''' <summary>Reads the cascade; a bare file name not found in the current folder is taken from the system's cascades.</summary>
        Public Sub New(ByVal strFileName As String)
            Dim strPath As String = ftnLocalPath(strFileName)
            If Not File.Exists(strPath) AndAlso File.Exists(Path.Combine(strSystemCascades, Path.GetFileName(strPath))) Then
                strPath = Path.Combine(strSystemCascades, Path.GetFileName(strPath))
            End If
            If Not File.Exists(strPath) Then Throw New FileNotFoundException("File " & strFileName & " not found", strFileName)
            ccClassifier = New CascadeClassifier(strPath)
            If ccClassifier.Empty() Then Throw New ArgumentException("No cascade could be read from " & strFileName)
        End Sub

    End Class

End Namespace
