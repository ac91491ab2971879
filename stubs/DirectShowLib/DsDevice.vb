' Stands in for DirectShowLib's device enumeration (DsDevice, FilterCategory): the one video input
' device is the stand-in camera of Emgu.CV.Capture, listed while its folder holds image files.
Namespace DirectShowLib

    ''' <summary>Device categories (DirectShow's category GUIDs).</summary>
    Public NotInheritable Class FilterCategory
        Public Shared ReadOnly VideoInputDevice As New Guid("860bb310-5d01-11d0-bd3b-00a0c911ce86")
    End Class

    ''' <summary>One device: its name and its moniker (for the stand-in camera: its folder).</summary>
    Public Class DsDevice
        Private ReadOnly strName As String
        Private ReadOnly objMoniker As Object

        Private Sub New(ByVal strDeviceName As String, ByVal objDeviceMoniker As Object)
            strName = strDeviceName
            objMoniker = objDeviceMoniker
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return strName
            End Get
        End Property

        Public ReadOnly Property Mon As Object
            Get
                Return objMoniker
            End Get
        End Property

        ''' <summary>The devices of a category, in the order the camera index counts them.</summary>
        Public Shared Function GetDevicesOfCat(ByVal guidCategory As Guid) As DsDevice()
            Dim strFolder As String = Emgu.CV.Capture.CameraFolder
            If guidCategory = FilterCategory.VideoInputDevice AndAlso Emgu.CV.Capture.FrameFiles(strFolder).Length > 0 Then
                Return New DsDevice() {New DsDevice("Image folder camera", strFolder)}
            End If
            Return New DsDevice() {}
        End Function
    End Class

End Namespace
