' Stand-in for Microsoft.Kinect (the Kinect for Windows depth sensor and its SDK): only the members
' that TorreRio calls. The stand-in sensor replays depth frames from files in a folder.
'
' Folder: KinectSensor.DepthFolder when set (tests set it), else appSettings key "KinectDepthFolder",
' else "KinectDepth" under the current directory. Relative paths are taken from the current
' directory. No *.pgm file there = no sensor attached (KinectSensor.KinectSensors is empty and a
' sensor got earlier reports Disconnected).
'
' Frame file format: binary 16-bit PGM, extension .pgm (lower case), one frame per file:
'   "P5" <width> <height> <maxval>   ASCII fields separated by whitespace ('#' starts a comment
'                                     line), width 640, height 480, maxval 65535 (or <= 255)
'   one whitespace byte, then 640 x 480 samples, row by row from the top-left pixel, each 2 bytes
'   big-endian (1 byte when maxval <= 255).
' A sample is the depth in millimetres along the camera axis; 0 means unknown (too near, too far
' or no return). Values above 32767 read as 32767. Files are played in ordinal name order, looping,
' one frame every 33 ms while the sensor runs and the depth stream is enabled.

Namespace Microsoft.Kinect

    Public Enum KinectStatus
        Disconnected
        Connected
        Initializing
        [Error]
        NotPowered
        NotReady
        InsufficientBandwidth
    End Enum

    Public Enum DepthImageFormat
        Undefined
        Resolution640x480Fps30
    End Enum

    Public Enum DepthRange
        [Default]
        Near
    End Enum

    Public Structure DepthImagePixel
        ''' <summary>Depth in millimetres, 0 = unknown.</summary>
        Public Property Depth As Short
    End Structure

    Public NotInheritable Class KinectSensor

        Private Const intMinElevationAngle As Integer = -27
        Private Const intMaxElevationAngle As Integer = 27

        Private Shared strDepthFolder As String
        Private Shared ksrSensor As KinectSensor   'the one stand-in sensor

        Private boolRunning As Boolean
        Private intElevationAngle As Integer
        Private intFrameNumber As Integer
        Private intInTick As Integer
        Friend ReadOnly objFrameLock As New Object
        Private ReadOnly tmrFrames As Timer
        Private strCachedFile As String
        Private datCachedFile As Date
        Private shtCachedDepth() As Short

        Public ReadOnly Property ColorStream As ColorImageStream = New ColorImageStream
        Public ReadOnly Property DepthStream As DepthImageStream
        Public ReadOnly Property SkeletonStream As SkeletonStream = New SkeletonStream
        Public ReadOnly Property AudioSource As KinectAudioSource = New KinectAudioSource
        Public Property ForceInfraredEmitterOff As Boolean

        Public Event DepthFrameReady As EventHandler(Of DepthImageFrameReadyEventArgs)

        Private Sub New()
            DepthStream = New DepthImageStream(Me)
            tmrFrames = New Timer(AddressOf subFrameTick)
        End Sub

        ''' <summary>Folder of the depth frame files (see the top of this file).</summary>
        Public Shared Property DepthFolder As String
            Get
                Dim strFolder As String = strDepthFolder
                If String.IsNullOrEmpty(strFolder) Then strFolder = ConfigurationManager.AppSettings("KinectDepthFolder")
                If String.IsNullOrEmpty(strFolder) Then strFolder = "KinectDepth"
                Return Path.GetFullPath(strFolder)
            End Get
            Set(value As String)
                strDepthFolder = value
            End Set
        End Property

        ''' <summary>One sensor while the folder holds frame files, none otherwise.</summary>
        Public Shared ReadOnly Property KinectSensors As ReadOnlyCollection(Of KinectSensor)
            Get
                Dim lstSensors As New List(Of KinectSensor)
                If ftnFrameFiles().Length > 0 Then
                    If ksrSensor Is Nothing Then ksrSensor = New KinectSensor
                    lstSensors.Add(ksrSensor)
                End If
                Return lstSensors.AsReadOnly
            End Get
        End Property

        Public ReadOnly Property Status As KinectStatus
            Get
                Return If(ftnFrameFiles().Length > 0, KinectStatus.Connected, KinectStatus.Disconnected)
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return boolRunning
            End Get
        End Property

        ''' <summary>Tilt in degrees, kept within -27..27.</summary>
        Public Property ElevationAngle As Integer
            Get
                Return intElevationAngle
            End Get
            Set(value As Integer)
                intElevationAngle = Math.Max(intMinElevationAngle, Math.Min(intMaxElevationAngle, value))
            End Set
        End Property

        Public Sub Start()
            If boolRunning Then Exit Sub
            If Status <> KinectStatus.Connected Then Throw New IOException("No Kinect depth frame files in " & DepthFolder)
            boolRunning = True
            tmrFrames.Change(33, 33)
        End Sub

        Public Sub [Stop]()
            tmrFrames.Change(Timeout.Infinite, Timeout.Infinite)
            SyncLock objFrameLock
                boolRunning = False
                Monitor.PulseAll(objFrameLock)
            End SyncLock
        End Sub

        ' One frame time: wakes OpenNextFrame and raises DepthFrameReady. A tick that comes while
        ' the previous one's handlers still run is dropped, as a slow reader drops frames.
        Private Sub subFrameTick(state As Object)
            If Interlocked.Exchange(intInTick, 1) = 1 Then Exit Sub
            Try
                Dim intFrame As Integer
                SyncLock objFrameLock
                    If Not boolRunning Then Exit Sub
                    intFrameNumber += 1
                    intFrame = intFrameNumber
                    Monitor.PulseAll(objFrameLock)
                End SyncLock
                If DepthStream.IsEnabled AndAlso DepthFrameReadyEvent IsNot Nothing Then
                    RaiseEvent DepthFrameReady(Me, New DepthImageFrameReadyEventArgs(Me, intFrame))
                End If
            Catch ex As Exception
                Trace.WriteLine("Kinect stand-in: DepthFrameReady handler failed: " & ex.ToString)
            Finally
                intInTick = 0
            End Try
        End Sub

        Friend ReadOnly Property FrameNumber As Integer
            Get
                Return intFrameNumber
            End Get
        End Property

        Private Shared Function ftnFrameFiles() As String()
            Dim strFolder As String = DepthFolder
            If Not Directory.Exists(strFolder) Then Return New String() {}
            Dim strFiles() As String = Directory.GetFiles(strFolder, "*.pgm")
            Array.Sort(strFiles, StringComparer.Ordinal)
            Return strFiles
        End Function

        ''' <summary>The frame for frame number intFrame (1, 2, ...), or Nothing if the files are gone.</summary>
        Friend Function ftnLoadFrame(intFrame As Integer) As DepthImageFrame
            Dim strFiles() As String = ftnFrameFiles()
            If strFiles.Length = 0 Then Return Nothing
            Dim strFile As String = strFiles((intFrame - 1) Mod strFiles.Length)
            SyncLock objFrameLock
                If strFile <> strCachedFile OrElse File.GetLastWriteTimeUtc(strFile) <> datCachedFile Then
                    shtCachedDepth = ftnReadPgm(strFile)
                    strCachedFile = strFile
                    datCachedFile = File.GetLastWriteTimeUtc(strFile)
                End If
                Return New DepthImageFrame(shtCachedDepth, DepthImageStream.intFrameWidth, DepthImageStream.intFrameHeight)
            End SyncLock
        End Function

        Private Shared Function ftnReadPgm(strFile As String) As Short()
            Dim bytData() As Byte = File.ReadAllBytes(strFile)
            Dim intPos As Integer = 0
            Dim strFields(3) As String
            For intField As Integer = 0 To 3
                Do  'skip whitespace and comment lines
                    Do While intPos < bytData.Length AndAlso Char.IsWhiteSpace(ChrW(bytData(intPos)))
                        intPos += 1
                    Loop
                    If intPos >= bytData.Length OrElse bytData(intPos) <> AscW("#"c) Then Exit Do
                    Do While intPos < bytData.Length AndAlso bytData(intPos) <> 10
                        intPos += 1
                    Loop
                Loop
                Dim intStart As Integer = intPos
                Do While intPos < bytData.Length AndAlso Not Char.IsWhiteSpace(ChrW(bytData(intPos)))
                    intPos += 1
                Loop
                strFields(intField) = Text.Encoding.ASCII.GetString(bytData, intStart, intPos - intStart)
            Next
            intPos += 1     'the single whitespace byte after maxval
            Dim intWidth, intHeight, intMaxVal As Integer
            If strFields(0) <> "P5" OrElse Not Integer.TryParse(strFields(1), intWidth) OrElse Not Integer.TryParse(strFields(2), intHeight) _
                OrElse Not Integer.TryParse(strFields(3), intMaxVal) Then Throw New InvalidDataException(strFile & " is not a binary PGM (P5) file")
            If intWidth <> DepthImageStream.intFrameWidth OrElse intHeight <> DepthImageStream.intFrameHeight Then
                Throw New InvalidDataException(strFile & " is " & intWidth & "x" & intHeight & ", a depth frame is 640x480")
            End If
            Dim intBytes As Integer = If(intMaxVal > 255, 2, 1)
            Dim shtDepth(intWidth * intHeight - 1) As Short
            If bytData.Length < intPos + shtDepth.Length * intBytes Then Throw New InvalidDataException(strFile & " is too short")
            For intPixel As Integer = 0 To shtDepth.Length - 1
                Dim intValue As Integer
                If intBytes = 2 Then
                    intValue = CInt(bytData(intPos)) * 256 + bytData(intPos + 1)
                Else
                    intValue = bytData(intPos)
                End If
                shtDepth(intPixel) = CShort(Math.Min(intValue, Short.MaxValue))
                intPos += intBytes
            Next
            Return shtDepth
        End Function

    End Class

    Public Class ColorImageStream
        Public ReadOnly Property IsEnabled As Boolean
        Public Sub Disable()
            _IsEnabled = False
        End Sub
    End Class

    Public Class SkeletonStream
        Public ReadOnly Property IsEnabled As Boolean
        Public Sub Disable()
            _IsEnabled = False
        End Sub
    End Class

    Public Class KinectAudioSource
        Public Sub [Stop]()
        End Sub
    End Class

    Public Class DepthImageStream
        Friend Const intFrameWidth As Integer = 640
        Friend Const intFrameHeight As Integer = 480
        Private ReadOnly ksrSensor As KinectSensor

        Public ReadOnly Property IsEnabled As Boolean
        Public ReadOnly Property Format As DepthImageFormat
        Public Property Range As DepthRange

        Friend Sub New(ksrOwner As KinectSensor)
            ksrSensor = ksrOwner
        End Sub

        Public Sub Enable(format As DepthImageFormat)
            If format <> DepthImageFormat.Resolution640x480Fps30 Then Throw New ArgumentException("Only Resolution640x480Fps30 is served")
            _Format = format
            _IsEnabled = True
        End Sub

        Public Sub Disable()
            _IsEnabled = False
        End Sub

        ''' <summary>
        ''' Waits for the next frame time up to millisecondsWait ms and returns that frame; Nothing on
        ''' timeout or while the sensor is stopped or the stream disabled.
        ''' </summary>
        Public Function OpenNextFrame(millisecondsWait As Integer) As DepthImageFrame
            Dim intFrame As Integer
            SyncLock ksrSensor.objFrameLock
                If Not ksrSensor.IsRunning OrElse Not IsEnabled Then Return Nothing
                Dim intLast As Integer = ksrSensor.FrameNumber
                Dim datEnd As Date = Now.AddMilliseconds(millisecondsWait)
                Do While ksrSensor.FrameNumber = intLast
                    Dim intLeft As Integer = CInt((datEnd - Now).TotalMilliseconds)
                    If intLeft <= 0 OrElse Not ksrSensor.IsRunning Then Return Nothing
                    Monitor.Wait(ksrSensor.objFrameLock, intLeft)
                Loop
                intFrame = ksrSensor.FrameNumber
            End SyncLock
            Return ksrSensor.ftnLoadFrame(intFrame)
        End Function
    End Class

    Public Class DepthImageFrame
        Implements IDisposable

        Private ReadOnly shtDepth() As Short

        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer

        Friend Sub New(shtFrameDepth() As Short, intWidth As Integer, intHeight As Integer)
            shtDepth = shtFrameDepth
            Width = intWidth
            Height = intHeight
        End Sub

        Public ReadOnly Property PixelDataLength As Integer
            Get
                Return shtDepth.Length
            End Get
        End Property

        ''' <summary>Copies the frame's depths (row by row from the top-left) into pixelData.</summary>
        Public Sub CopyDepthImagePixelDataTo(pixelData() As DepthImagePixel)
            If pixelData Is Nothing OrElse pixelData.Length < shtDepth.Length Then Throw New ArgumentException("pixelData must hold PixelDataLength pixels")
            For intPixel As Integer = 0 To shtDepth.Length - 1
                pixelData(intPixel).Depth = shtDepth(intPixel)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DepthImageFrameReadyEventArgs
        Inherits EventArgs

        Private ReadOnly ksrSensor As KinectSensor
        Private ReadOnly intFrame As Integer

        Friend Sub New(ksrFrom As KinectSensor, intFrameNumber As Integer)
            ksrSensor = ksrFrom
            intFrame = intFrameNumber
        End Sub

        ''' <summary>The frame this event announces, or Nothing if the frame files are gone.</summary>
        Public Function OpenDepthImageFrame() As DepthImageFrame
            Return ksrSensor.ftnLoadFrame(intFrame)
        End Function
    End Class

End Namespace
