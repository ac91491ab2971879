' Converts the locked map bitmap into per-cell arrays, then builds one particle's table of squared
' distances to the nearest wall edge. subConvertMapToArrays copies the pixel bytes and classifies
' each cell from the second byte of its 4-byte pixel. It then releases the bitmap and calls
' subInitializeDistanceFromWallSquaredArray before subGenerateDistanceFromWallSquaredArray,
' because the fill only ever lowers values and needs a reset table. Edge cells found by the
' generator are passed to subGenerateDistanceFromWallSquaredArrayValues, which lowers the values
' in a square around each one. The arrays are indexed (particle, x, y).
Namespace TorreRio
Module modMapArray

    ''' <summary>
    ''' intParticleNumber selects whose wall flags and distance table are built; it is passed ByRef
    ''' but not changed here.
    ''' </summary>
    Public Sub subConvertMapToArrays(ByRef intParticleNumber As Integer)
        strStatusDriving = "Generating Map Array"
        Dim bmpDataMapBit As System.Drawing.Imaging.BitmapData = ftnLockMap()
        Dim pmapPointer As IntPtr
        Dim intMaxPtr As Integer
        Dim byteImage() As Byte
        Dim intPixelPoint As Integer
        ' Byte length of one row at 4 bytes per pixel; rows are indexed by this value rather than
        ' by Stride.
        Dim intXBitToByteFx As Integer = intMapWidth * 4
        Dim byteCurrentPoint As Byte
        pmapPointer = bmpDataMapBit.Scan0
        ' The absolute Stride keeps the byte count positive even when the bitmap reports a
        ' negative stride.
        intMaxPtr = Math.Abs(bmpDataMapBit.Stride) * intMapHeight
        ReDim byteImage(0 To intMaxPtr - 1)
        System.Runtime.InteropServices.Marshal.Copy(pmapPointer, byteImage, 0, intMaxPtr)
        ' Without SLAM the pixels mark walls for the given particle and set the grey and no-go
        ' flags; with SLAM they seed occupancy odds in the particle-0 slot.
        If boolSlam = False Then
            ReDim boolGreySpace(0 To intMapWidth, 0 To intMapHeight)
            ReDim boolNoGo(0 To intMapWidth, 0 To intMapHeight)
            For intX As Integer = 0 To intMapWidth - 1
                ' Offset 1 picks the second byte of each 4-byte pixel; for example x = 3 gives
                ' byte 13 of its row.
                intPixelPoint = (intX * 4) + 1
                For intY As Integer = 0 To intMapHeight - 1
                    intDistanceFromWallSquaredArray(0, intX, intY) = intTotallySafeDistanceFromWallSquared
                    ' Row y starts at intMapWidth * 4 * y, so with a width of 100 the cell (3, 2)
                    ' reads byte 800 + 13 = 813.
                    byteCurrentPoint = byteImage((intXBitToByteFx * intY) + intPixelPoint)
                    ' Byte 0 marks a wall. Any other value leaves the occupied flag as it was and
                    ' sets the grey and no-go flags by exact match on 223 and 1.
                    If byteCurrentPoint = 0 Then
                        boolOccupiedCell(intParticleNumber, intX, intY) = True
                    Else
                        boolGreySpace(intX, intY) = (byteCurrentPoint = 223)
                        boolNoGo(intX, intY) = (byteCurrentPoint = 1)
                    End If
                Next
            Next
        Else
            ReDim byteParticleMapOccupencyOdds(0 To 32, 0 To intMapWidth, 0 To intMapHeight)
            For intX As Integer = 0 To intMapWidth - 1
                intPixelPoint = (intX * 4) + 1
                For intY As Integer = 0 To intMapHeight - 1
                    byteCurrentPoint = byteImage((intXBitToByteFx * intY) + intPixelPoint)
                    ' Odds are 255 for a wall (byte 0), 0 for free space (byte 255) and 16 for any
                    ' other shade.
                    If byteCurrentPoint = 0 Then
                        boolOccupiedCell(0, intX, intY) = True
                        byteParticleMapOccupencyOdds(0, intX, intY) = 255
                    ElseIf byteCurrentPoint = 255 Then
                        boolOccupiedCell(0, intX, intY) = False
                        byteParticleMapOccupencyOdds(0, intX, intY) = 0
                    Else
                        boolOccupiedCell(0, intX, intY) = False
                        byteParticleMapOccupencyOdds(0, intX, intY) = 16
                    End If
                Next
            Next
        End If
        ' The bitmap is released before the distance pass, which reads only the arrays filled
        ' above.
        subUnLockMap(bmpDataMapBit)
        subInitializeDistanceFromWallSquaredArray()
        subGenerateDistanceFromWallSquaredArray(intParticleNumber)
        strStatusDriving = "Map Array Generated "
    End Sub

    Public Sub subInitializeDistanceFromWallSquaredArray()
        ' ReDim discards the old table. Slots 0 to 31 are then set to
        ' intTotallySafeDistanceFromWallSquared so that the minimum-taking fill starts from that
        ' value.
        ReDim intDistanceFromWallSquaredArray(0 To 32, 0 To intMapWidth, 0 To intMapHeight)

        For intParticle = 0 To 31
            For intX As Integer = 0 To intMapWidth - 1
                For intY As Integer = 0 To intMapHeight - 1
                    intDistanceFromWallSquaredArray(intParticle, intX, intY) = intTotallySafeDistanceFromWallSquared
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Finds obstacle edge cells for one particle and spreads squared distances from each one,
    ''' within a radius chosen by whether the particle is the best one.
    ''' </summary>
    Public Sub subGenerateDistanceFromWallSquaredArray(ByRef intParticleNumber As Integer)
        Dim intUpdateDistance As Integer
        ' The best particle spreads up to one cell short of intTotallySafeDistanceFromWall; every
        ' other particle spreads only sngOneSigma cells, rounded to an Integer.
        If intParticleNumber = intBestParticle Then
            intUpdateDistance = intTotallySafeDistanceFromWall - 1
        Else
            intUpdateDistance = sngOneSigma
        End If
        ' Border rows and columns are skipped so that the four neighbour reads stay inside the
        ' map; wall cells on the border never seed distances.
        For intX As Integer = 1 To intMapWidth - 2
            For intY As Integer = 1 To intMapHeight - 2
                ' An occupied cell with at least one free 4-neighbour is an edge. The ElseIf chain
                ' seeds it once even when several neighbours are free, and enclosed wall cells
                ' seed nothing.
                If boolOccupiedCell(intParticleNumber, intX, intY) = True Then
                    If boolOccupiedCell(intParticleNumber, intX, intY + 1) = False Then
                        subGenerateDistanceFromWallSquaredArrayValues(intParticleNumber, intX, intY, intUpdateDistance)
                    ElseIf boolOccupiedCell(intParticleNumber, intX, intY - 1) = False Then
                        subGenerateDistanceFromWallSquaredArrayValues(intParticleNumber, intX, intY, intUpdateDistance)
                    ElseIf boolOccupiedCell(intParticleNumber, intX + 1, intY) = False Then
                        subGenerateDistanceFromWallSquaredArrayValues(intParticleNumber, intX, intY, intUpdateDistance)
                    ElseIf boolOccupiedCell(intParticleNumber, intX - 1, intY) = False Then
                        subGenerateDistanceFromWallSquaredArrayValues(intParticleNumber, intX, intY, intUpdateDistance)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lowers the squared distances in a square of half-width intUpdateDistance centred on the edge
    ''' cell (intX, intY).
    ''' </summary>
    Public Sub subGenerateDistanceFromWallSquaredArrayValues(ByRef intParticleNumber As Integer, ByRef intX As Integer, ByRef intY As Integer, ByRef intUpdateDistance As Integer)
        Dim intUpdateX As Integer
        Dim intUpdateY As Integer
        Dim intBoxDistance As Integer

        ' The square is clamped to the map: with radius 3 around (1, 10), x runs from 0 to 4
        ' rather than from -2 to 4.
        For intUpdateX = Math.Max(intX - intUpdateDistance, 0) To Math.Min(intX + intUpdateDistance, intMapWidth - 1)
            intBoxDistance = Math.Abs(intUpdateX - intX)
            For intUpdateY = Math.Max(intY - intUpdateDistance, 0) To Math.Min(intY + intUpdateDistance, intMapHeight - 1)
                ' Each cell keeps the smaller of its value and the table entry for its absolute
                ' offsets, so the processing order of edges does not matter; offsets (2, 1) read
                ' intSquareDistanceArray(2, 1). Cells outside every square keep their reset value.
                intDistanceFromWallSquaredArray(intParticleNumber, intUpdateX, intUpdateY) = Math.Min(intDistanceFromWallSquaredArray(intParticleNumber, intUpdateX, intUpdateY), intSquareDistanceArray(intBoxDistance, Math.Abs(intUpdateY - intY)))
            Next
        Next

    End Sub

End Module
End Namespace
