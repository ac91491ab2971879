' Stand-in for Phidget21 (the Phidgets .NET library) and its PhidgetSpatial device (accelerometer,
' gyro and compass board): only the members that TorreRio's frmSpatial uses. No device is ever
' attached here: open() starts waiting for one, nothing attaches, so Attach and SpatialData are
' never raised and the board reports no compass axes.

Namespace Phidgets

    Public Class CompassAxis
    End Class

    ''' <summary>One sample of the board; MagneticField holds x, y, z in gauss.</summary>
    Public Class SpatialEventData
        Public ReadOnly Property MagneticField As Double()
        Friend Sub New(dblMagneticField() As Double)
            MagneticField = dblMagneticField
        End Sub
    End Class

    Public Class Spatial
        Public Event Attach As EventHandler(Of AttachEventArgs)
        Public Event Detach As EventHandler(Of DetachEventArgs)
        Public Event SpatialData As EventHandler(Of SpatialDataEventArgs)

        ''' <summary>Compass axes of the attached board: none while nothing is attached.</summary>
        Public ReadOnly Property compassAxes As New ReadOnlyCollection(Of CompassAxis)(New List(Of CompassAxis))

        ''' <summary>Starts looking for a board; one would attach later through the Attach event.</summary>
        Public Sub open()
        End Sub

        Public Sub close()
        End Sub
    End Class

End Namespace

Namespace Phidgets.Events

    Public Class AttachEventArgs
        Inherits EventArgs
    End Class

    Public Class DetachEventArgs
        Inherits EventArgs
    End Class

    Public Class SpatialDataEventArgs
        Inherits EventArgs
        Public ReadOnly Property spatialData As SpatialEventData()
        Friend Sub New(sedData() As SpatialEventData)
            spatialData = sedData
        End Sub
    End Class

End Namespace
