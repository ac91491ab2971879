' Builds the navigation cost grid from either the bitmap map or the SLAM raw map, then derives a
' distance-from-wall array and raises costs on free cells near walls. subConvertMapToArray fills
' byteNavigationMap and the intBestParticle layer of boolOccupiedCell, then calls
' subGenerateDistanceFromWallArray and subAddBufferSpace in that order. The order matters because
' the buffer pass only spreads from occupied cells whose wall distance is 0, which the distance
' pass sets. All three routines share module-level arrays sized by intMapWidth and intMapHeight.
' Exceptions are logged and swallowed, so a failure leaves the arrays partly filled.
Namespace TorreRio
Module modNavigationArray
    Public Sub subConvertMapToArray()
        Try
            strStatusDriving = "Generating Map Array"
            frmTorreRioTop.subUpdateStatusLine()
            Dim intX As Short
            Dim intY As Short
            Dim clrTemp As Color
            If boolSlam = False Then
                ' Arrays are only resized on the bitmap path, so the SLAM path relies on them
                ' already being sized to the current map.
                ReDim byteNavigationMap(intMapWidth, intMapHeight)
                ReDim boolOccupiedCell(intParticles, intMapWidth, intMapHeight)
                ReDim boolCompassIsSuspect(intMapWidth, intMapHeight)
                ReDim byteDistanceFromWallArray(intMapWidth, intMapHeight)
                For intX = 0 To intMapWidth - 1
                    For intY = 0 To intMapHeight - 1
                        clrTemp = bmpMap.GetPixel(intX, intY)
                        ' Only the exact colour 255,216,176 marks a compass-suspect cell.
                        boolCompassIsSuspect(intX, intY) = (clrTemp.R = 255) And (clrTemp.G = 216) And (clrTemp.B = 176)

                        ' Only pure black counts as occupied, and only the best particle's layer
                        ' is written.
                        boolOccupiedCell(intBestParticle, intX, intY) = (clrTemp.R = 0) And (clrTemp.G = 0) And (clrTemp.B = 0)
                        If boolCompassIsSuspect(intX, intY) Then
                            byteNavigationMap(intX, intY) = 0 ' Cell is Unknown/Unoccupied and can not be traveled to.
                        Else
                            ' Cost is the inverted green channel, so a white pixel gives 0 and a
                            ' black pixel gives 255.
                            byteNavigationMap(intX, intY) = 255 - bmpMap.GetPixel(intX, intY).G
                        End If
                    Next
                    ' Called once per column, not per cell, to limit the overhead while still
                    ' yielding during long maps.
                    subDoEventsIfMainThread()
                Next
            Else
                For intX = 0 To intMapWidth - 1
                    For intY = 0 To intMapHeight - 1
                        ' Thresholds the raw SLAM value: 0 to 127 becomes free with cost 0, and
                        ' 128 to 255 becomes occupied with cost 255.
                        If byteSlamRawMapArray(intX, intY) < 128 Then
                            byteNavigationMap(intX, intY) = 0
                            boolOccupiedCell(intBestParticle, intX, intY) = False
                        Else
                            byteNavigationMap(intX, intY) = 255
                            boolOccupiedCell(intBestParticle, intX, intY) = True
                        End If
                    Next
                    subDoEventsIfMainThread()
                Next
            End If
            subGenerateDistanceFromWallArray()
            subAddBufferSpace()

            strStatusDriving = "Map Array Generated "
            frmTorreRioTop.subUpdateStatusLine()

        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subConvertMapToArray")
        End Try
    End Sub
    Public Sub subGenerateDistanceFromWallArray()
        Try
            ' The Single quotient is rounded into a Byte, so a sngOneDotFiveSigma of 6 and a grid
            ' size of 2 give a 3-cell search radius and a default distance of 4.
            Dim bytePixelsToCheck As Byte = sngOneDotFiveSigma / sngGridSize
            Dim byteMaxPixelDistance As Byte = bytePixelsToCheck + 1
            Dim shortTempDistance As Short
            Dim typeUnknownLocation As typeMapCoordinate
            Dim intMinX As Short
            Dim intMaxX As Short
            Dim intMinY As Short
            Dim intMaxY As Short
            ' Default all values to max pixel Distance
            For typeUnknownLocation.X = 0 To intMapWidth - 1
                For typeUnknownLocation.Y = 0 To intMapHeight - 1
                    ' Every cell starts at the default; an occupied cell then drops to 0 only if a
                    ' 4-neighbour inside the map is free, so interior wall cells and free cells
                    ' keep the default.
                    byteDistanceFromWallArray(typeUnknownLocation.X, typeUnknownLocation.Y) = byteMaxPixelDistance
                    If boolOccupiedCell(intBestParticle, typeUnknownLocation.X, typeUnknownLocation.Y) Then
                        ' check to see if there is wall contact in each direction
                        If (typeUnknownLocation.Y < intMapHeight - 1) AndAlso (Not boolOccupiedCell(intBestParticle, typeUnknownLocation.X, typeUnknownLocation.Y + 1)) Then
                            byteDistanceFromWallArray(typeUnknownLocation.X, typeUnknownLocation.Y) = 0
                        End If
                        If (typeUnknownLocation.Y > 0) AndAlso (Not boolOccupiedCell(intBestParticle, typeUnknownLocation.X, typeUnknownLocation.Y - 1)) Then
                            byteDistanceFromWallArray(typeUnknownLocation.X, typeUnknownLocation.Y) = 0
                        End If
                        If (typeUnknownLocation.X < intMapWidth - 1) AndAlso (Not boolOccupiedCell(intBestParticle, typeUnknownLocation.X + 1, typeUnknownLocation.Y)) Then
                            byteDistanceFromWallArray(typeUnknownLocation.X, typeUnknownLocation.Y) = 0
                        End If
                        If (typeUnknownLocation.X > 0) AndAlso (Not boolOccupiedCell(intBestParticle, typeUnknownLocation.X - 1, typeUnknownLocation.Y)) Then
                            byteDistanceFromWallArray(typeUnknownLocation.X, typeUnknownLocation.Y) = 0
                        End If
                    End If
                Next
            Next
            ' Second pass spreads distances outward from each wall-edge cell, keeping the smallest
            ' value seen, so overlapping squares from neighbouring edge cells leave the distance
            ' to the nearest edge.
            For intX As Short = 0 To intMapWidth - 1
                For intY As Short = 0 To intMapHeight - 1
                    typeUnknownLocation.X = intX
                    typeUnknownLocation.Y = intY
                    ' determin known status
                    If byteDistanceFromWallArray(intX, intY) = 0 Then
                        intMinX = intX - bytePixelsToCheck
                        intMaxX = intX + bytePixelsToCheck
                        intMinY = intY - bytePixelsToCheck
                        intMaxY = intY + bytePixelsToCheck

                        ' Clips the square so the scan never indexes outside the arrays near the
                        ' map border.
                        subCheckMapArrayLimits(intMinX, intMaxX, intMinY, intMaxY)
                        Dim typeCoordinate2 As typeMapCoordinate
                        For typeCoordinate2.X = intMinX To intMaxX
                            For typeCoordinate2.Y = intMinY To intMaxY
                                shortTempDistance = ftnDistanceBetweenLocations(typeUnknownLocation, typeCoordinate2)
                                If shortTempDistance < byteDistanceFromWallArray(typeCoordinate2.X, typeCoordinate2.Y) Then
                                    byteDistanceFromWallArray(typeCoordinate2.X, typeCoordinate2.Y) = shortTempDistance
                                End If
                            Next
                        Next
                    End If
                Next
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subGenerateDistanceFromWallArray")
        End Try
    End Sub
    Public Sub subAddBufferSpace()
        Try
            ' add buffer space around occupied cells
            Dim shortDistanceInUnits As Short
            Dim shortBufferUnitsAloowed As Short
            Dim byteDesiredBuffer As Short
            ' Buffer radius in cells is the robot radius plus six inches divided by the grid size,
            ' clamped to 1 through 32 cells.
            intBufferSpaceMaxSize = (sngBotRadius + sngSixInches) / sngGridSize

            If intBufferSpaceMaxSize > 32 Then intBufferSpaceMaxSize = 32
            If intBufferSpaceMaxSize = 0 Then intBufferSpaceMaxSize = 1
            ' Converted back to map units so the distance test below trims the square scan to a
            ' disc.
            shortBufferUnitsAloowed = intBufferSpaceMaxSize * sngGridSize

            Dim typeCoordinate1 As typeMapCoordinate
            Dim typeTempCoordinate2 As typeMapCoordinate
            For intX As Short = 0 To intMapWidth - 1
                For intY As Short = 0 To intMapHeight - 1
                    typeCoordinate1.X = intX
                    typeCoordinate1.Y = intY
                    ' Only wall-edge cells spread a buffer, since interior occupied cells have no
                    ' free neighbours to reach first.
                    If boolOccupiedCell(intBestParticle, intX, intY) AndAlso byteDistanceFromWallArray(intX, intY) = 0 Then
                        Dim intMinX As Short = intX - intBufferSpaceMaxSize
                        Dim intMaxX As Short = intX + intBufferSpaceMaxSize
                        Dim intMinY As Short = intY - intBufferSpaceMaxSize
                        Dim intMaxY As Short = intY + intBufferSpaceMaxSize

                        subCheckMapArrayLimits(intMinX, intMaxX, intMinY, intMaxY)
                        For typeTempCoordinate2.X = intMinX To intMaxX
                            For typeTempCoordinate2.Y = intMinY To intMaxY

                                ' Occupied cells are skipped, so their existing cost stays
                                ' unchanged.
                                If Not boolOccupiedCell(intBestParticle, typeTempCoordinate2.X, typeTempCoordinate2.Y) Then
                                    shortDistanceInUnits = ftnDistanceBetweenLocations(typeCoordinate1, typeTempCoordinate2)
                                    If shortDistanceInUnits <= shortBufferUnitsAloowed Then
                                        ' convert to inches
                                        byteDesiredBuffer = 32 - ftnMapUnitsToInches(shortDistanceInUnits)
                                        ' remove any inches that are not at target priority
                                        If byteDesiredBuffer < 2 Then byteDesiredBuffer = 2
                                        ' Only raises a cell's cost, so the nearest wall wins
                                        ' where buffers overlap, and cells already costlier from
                                        ' the map keep their value.
                                        If byteDesiredBuffer > byteNavigationMap(typeTempCoordinate2.X, typeTempCoordinate2.Y) Then
                                            byteNavigationMap(typeTempCoordinate2.X, typeTempCoordinate2.Y) = byteDesiredBuffer
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
            Next
        Catch ex As Exception
            ' Logged and swallowed like the other routines, so callers cannot tell the buffer pass
            ' stopped early.
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subAddBufferSpace")
        End Try
    End Sub

End Module
End Namespace
