' Stands in for DirectShowLib's filter graph, filters, pins and media types: enough to open the
' stand-in camera's capture pin and enumerate its formats (one RGB24 format per frame size found
' in its folder).
Namespace DirectShowLib

    Public NotInheritable Class PinCategory
        Public Shared ReadOnly Capture As New Guid("fb6c4281-0353-11d1-905f-0000c0cc16ba")
    End Class

    Public Interface IBaseFilter
    End Interface

    Public Interface IPin
        Function EnumMediaTypes(ByRef ppEnum As IEnumMediaTypes) As Integer
    End Interface

    Public Interface IEnumMediaTypes
        Function [Next](ByVal intCount As Integer, ByVal amtMediaTypes() As AMMediaType, ByVal ptrFetched As IntPtr) As Integer
    End Interface

    Public Interface IFilterGraph2
        Function AddSourceFilterForMoniker(ByVal objMoniker As Object, ByVal objBindContext As Object, ByVal strFilterName As String,
                                          ByRef ibfFilter As IBaseFilter) As Integer
    End Interface

    Public Class FilterGraph
        Implements IFilterGraph2

        ''' <summary>Adds the device's source filter; fails (E_FAIL) for anything but a stand-in camera's moniker.</summary>
        Public Function AddSourceFilterForMoniker(ByVal objMoniker As Object, ByVal objBindContext As Object, ByVal strFilterName As String,
                                                  ByRef ibfFilter As IBaseFilter) As Integer Implements IFilterGraph2.AddSourceFilterForMoniker
            If TypeOf objMoniker IsNot String Then Return &H80004005
            ibfFilter = New CameraFilter(CStr(objMoniker))
            Return 0
        End Function
    End Class

    Public NotInheritable Class DsFindPin
        ''' <summary>The intIndex-th pin of a category; the stand-in camera has one capture pin.</summary>
        Public Shared Function ByCategory(ByVal ibfFilter As IBaseFilter, ByVal guidCategory As Guid, ByVal intIndex As Integer) As IPin
            Dim cfCamera As CameraFilter = TryCast(ibfFilter, CameraFilter)
            If cfCamera Is Nothing Then Throw New ArgumentNullException(NameOf(ibfFilter))
            If guidCategory <> PinCategory.Capture OrElse intIndex <> 0 Then Return Nothing
            Return New CameraPin(cfCamera.strFolder)
        End Function
    End Class

    ''' <summary>A media type; formatPtr points at its VideoInfoHeader (freed with the object).</summary>
    Public Class AMMediaType
        Public formatPtr As IntPtr

        Protected Overrides Sub Finalize()
            If formatPtr <> IntPtr.Zero Then Marshal.FreeCoTaskMem(formatPtr)
            MyBase.Finalize()
        End Sub
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Structure BitmapInfoHeader
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Short
        Public BitCount As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Class VideoInfoHeader
        Public BmiHeader As BitmapInfoHeader
    End Class

    Friend Class CameraFilter
        Implements IBaseFilter
        Friend ReadOnly strFolder As String

        Friend Sub New(ByVal strCameraFolder As String)
            strFolder = strCameraFolder
        End Sub
    End Class

    Friend Class CameraPin
        Implements IPin
        Private ReadOnly strFolder As String

        Friend Sub New(ByVal strCameraFolder As String)
            strFolder = strCameraFolder
        End Sub

        ''' <summary>
        ''' Like a camera driver's capture pin, lists every format it offers (each frame size found, in
        ''' file order).
        ''' </summary>
        Public Function EnumMediaTypes(ByRef ppEnum As IEnumMediaTypes) As Integer Implements IPin.EnumMediaTypes
            Dim lstSizes As New List(Of Drawing.Size)
            For Each strFile As String In Emgu.CV.Capture.FrameFiles(strFolder)
                Dim imgFrame As New Emgu.CV.Image(Of Emgu.CV.Structure.Bgr, Byte)(strFile)
                Dim szFrame As New Drawing.Size(imgFrame.Width, imgFrame.Height)
                If Not lstSizes.Contains(szFrame) Then lstSizes.Add(szFrame)
            Next
            ppEnum = New MediaTypeList(lstSizes)
            Return 0
        End Function
    End Class

    Friend Class MediaTypeList
        Implements IEnumMediaTypes
        Private ReadOnly lstSizes As List(Of Drawing.Size)
        Private intNext As Integer

        Friend Sub New(ByVal lstFrameSizes As List(Of Drawing.Size))
            lstSizes = lstFrameSizes
        End Sub

        ''' <summary>Fills up to intCount entries (Nothing past the end); S_OK when all were filled, else S_FALSE.</summary>
        Public Function [Next](ByVal intCount As Integer, ByVal amtMediaTypes() As AMMediaType, ByVal ptrFetched As IntPtr) As Integer Implements IEnumMediaTypes.Next
            Dim intFetched As Integer = 0
            For i As Integer = 0 To intCount - 1
                amtMediaTypes(i) = Nothing
                If intNext < lstSizes.Count Then
                    Dim vihFormat As New VideoInfoHeader()
                    vihFormat.BmiHeader.Size = Marshal.SizeOf(GetType(BitmapInfoHeader))
                    vihFormat.BmiHeader.Width = lstSizes(intNext).Width
                    vihFormat.BmiHeader.Height = lstSizes(intNext).Height
                    vihFormat.BmiHeader.Planes = 1
                    vihFormat.BmiHeader.BitCount = 24
                    amtMediaTypes(i) = New AMMediaType With {.formatPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(GetType(VideoInfoHeader)))}
                    Marshal.StructureToPtr(vihFormat, amtMediaTypes(i).formatPtr, False)
                    intNext += 1
                    intFetched += 1
                End If
            Next
            If ptrFetched <> IntPtr.Zero Then Marshal.WriteInt32(ptrFetched, intFetched)
            Return If(intFetched = intCount, 0, 1)
        End Function
    End Class

End Namespace
