' Stands in for Emgu.CV's colour types and OpenCV structures (Emgu.CV.Structure, and IColor from
' Emgu.CV): only the members the program uses.
Namespace Emgu.CV

    ''' <summary>A pixel colour type: its number of channels and its value in each.</summary>
    Public Interface IColor
        ReadOnly Property Dimension As Integer
        ReadOnly Property Values As Double()
    End Interface

End Namespace

Namespace Emgu.CV.Structure

    ''' <summary>One gray channel.</summary>
    Public Structure Gray
        Implements IColor
        Public Intensity As Double

        Public Sub New(ByVal dblIntensity As Double)
            Intensity = dblIntensity
        End Sub

        Public ReadOnly Property Dimension As Integer Implements IColor.Dimension
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property Values As Double() Implements IColor.Values
            Get
                Return New Double() {Intensity}
            End Get
        End Property
    End Structure

    ''' <summary>Blue, green, red channels (OpenCV's order).</summary>
    Public Structure Bgr
        Implements IColor
        Public Blue, Green, Red As Double

        Public Sub New(ByVal colColor As Drawing.Color)
            Blue = colColor.B
            Green = colColor.G
            Red = colColor.R
        End Sub

        Public ReadOnly Property Dimension As Integer Implements IColor.Dimension
            Get
                Return 3
            End Get
        End Property

        Public ReadOnly Property Values As Double() Implements IColor.Values
            Get
                Return New Double() {Blue, Green, Red}
            End Get
        End Property
    End Structure

    ''' <summary>When an iterative computation stops: after max_iter steps and/or below epsilon.</summary>
    Public Structure MCvTermCriteria
        Public type As Integer
        Public max_iter As Integer
        Public epsilon As Double

        Public Sub New(ByVal intMaxIteration As Integer, ByVal dblEpsilon As Double)
            type = 3 ' iterations and epsilon both count
            max_iter = intMaxIteration
            epsilon = dblEpsilon
        End Sub
    End Structure

    ''' <summary>A Hershey font with its horizontal and vertical scale.</summary>
    Public Structure MCvFont
        Public font_face As CvEnum.FONT
        Public hscale As Double
        Public vscale As Double
        Public thickness As Integer

        Public Sub New(ByVal fntFace As CvEnum.FONT, ByVal dblHScale As Double, ByVal dblVScale As Double)
            font_face = fntFace
            hscale = dblHScale
            vscale = dblVScale
            thickness = 1
        End Sub
    End Structure

    ''' <summary>One detection of a Haar cascade: the rectangle it covers.</summary>
    Public Structure MCvAvgComp
        Public rect As Drawing.Rectangle
    End Structure

End Namespace
