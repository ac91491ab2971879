Option Explicit On

Imports System.Drawing.Drawing2D

Namespace TorreRio
''' <summary>
''' Every drawing routine here takes a fresh Graphics from myMap and draws on the screen directly;
''' nothing is kept between calls, so anything drawn disappears when the form repaints.
''' </summary>
Module modMapDraw


#Region "Delegates"
    ''' <summary>
    ''' This signature matches the small-circle routines, so a routine can wrap itself in it and
    ''' pass itself to Invoke from a worker thread.
    ''' </summary>
    Delegate Sub DelegateDrawSmallBlueCircle(ByVal tmcMapLocation As typeMapCoordinate)

    Delegate Sub DelegateDrawSmallRedCircle(ByVal tmcMapLocation As typeMapCoordinate)

#End Region

#Region "Subroutines"
    ''' <summary>
    ''' Draws the bot as a green disc with a yellow heading line, plus the uncertainty outline when
    ''' the bot is stationary. A call from a thread other than the one owning myMap draws nothing
    ''' and is not marshalled.
    ''' </summary>
    Public Sub subDrawBot(ByVal tbpBotPose As typeBotPose)
        'This procedure draws the bot with its yellow orientation vector at the coordinates passed to it

        Dim intPixelX As Integer
        Dim intPixelY As Integer
        Dim intDiameter As Integer

        Dim sngZoomedDiameter As Single

        Dim intOrientationEndX As Integer
        Dim intOrientationEndY As Integer

        'prevents multiple threads accessing the form at once (told by the thread's name: on
        'another thread frmTorreRioTop is that thread's own hidden copy, which never needs Invoke)
        If Threading.Thread.CurrentThread.Name <> "threadTorreRioTop" Then Exit Sub


        ' A location of exactly (0,0) is treated as unset, so no bot is drawn for it.
        If Not (tbpBotPose.Location.X = 0 And tbpBotPose.Location.Y = 0) Then

            ' The bot diameter is in map units and sngGridSize map units make one map cell. For
            ' example, diameter 30, grid 5 and zoom 2 give 12 screen pixels.
            sngZoomedDiameter = sngBotDiameter * sngZoom / sngGridSize

            'make sure bot is within the limits of the array so that it doesn't cause it to crash
            tbpBotPose.Location = ftnCheckMapArrayLimits(tbpBotPose.Location)

            ' The \ operator rounds the Single to a whole number before dividing, so odd pixel
            ' diameters lose half a pixel. For example, 12 gives 6 and 13 also gives 6.
            intDiameter = CInt(sngZoomedDiameter \ 2)


            'convert from map pixels to on screen location
            intPixelX = CInt(Int(tbpBotPose.Location.X * sngZoom))
            intPixelY = CInt(Int(tbpBotPose.Location.Y * sngZoom))

            'draw green circle to represent bot
            Dim g As Graphics = frmTorreRioTop.myMap.CreateGraphics
            g.DrawArc(Pens.Green, intPixelX - intDiameter, intPixelY - intDiameter, sngZoomedDiameter, sngZoomedDiameter, 0, 360)
            g.FillEllipse(Brushes.Green, intPixelX - intDiameter, intPixelY - intDiameter, sngZoomedDiameter, sngZoomedDiameter)

            'draw a yellow line to represent botsorientation
            intOrientationEndX = CInt(intPixelX + (intDiameter * Math.Cos(ftnDegreeToRadian(tbpBotPose.Orientation))))
            ' Screen Y grows downward, so the sine term is subtracted. A heading of 90 degrees
            ' therefore points straight up the screen, intDiameter pixels from the centre.
            intOrientationEndY = CInt(intPixelY - (intDiameter * Math.Sin(ftnDegreeToRadian(tbpBotPose.Orientation))))
            g.DrawLine(Pens.Yellow, intPixelX, intPixelY, intOrientationEndX, intOrientationEndY)
            ' This is drawn after the disc so the outline stays visible on top of it.
            If Not boolBotIsMoving Then
                subDrawBotUncertaintyOutline()
            End If
            g.Flush()
            g.Dispose()
        End If


        ' This block runs even when the pose is unset, so the landmark editor's box is still
        ' refreshed.
        If frmLandMarkEdit.Visible = True Then
            'redraw the validity box in case it has been movedor changed.
            subDrawLandMark()
            'redraw the entire screen to stop the previous validity box appearing
            frmLandMarkEdit.Refresh()
        End If


    End Sub


    ''' <summary>
    ''' Erases the bot at its old location, then draws it at the new pose.
    ''' </summary>
    Public Sub subDrawBot(ByVal tbpBotPose As typeBotPose, ByVal tmcOldBotLocation As typeMapCoordinate)
        subEraseOldBotLocation(tmcOldBotLocation)
        subDrawBot(tbpBotPose)
    End Sub

    ''' <summary>
    ''' A 5-unit dot in the given colour, drawn like the purple one.
    ''' </summary>
    Public Sub subDrawSmallCircle(ByVal tmcMapLocation As typeMapCoordinate, ByVal colColor As Color)
        If frmTorreRioTop.InvokeRequired Then Exit Sub
        tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)
        Using g As Graphics = frmTorreRioTop.myMap.CreateGraphics, brsColor As New SolidBrush(colColor)
            g.FillEllipse(brsColor, CInt((tmcMapLocation.X - 2.5) * sngZoom), CInt((tmcMapLocation.Y - 2.5) * sngZoom), CInt(5 * sngZoom), CInt(5 * sngZoom))
        End Using
    End Sub

    ''' <summary>
    ''' Paints a white disc of bot size over the old position. It runs only in the show-more view,
    ''' so in the reduced view old positions stay on screen.
    ''' </summary>
    Public Sub subEraseOldBotLocation(ByVal tmcOldBotLocation As typeMapCoordinate)
        'This sub simply redraws the previous estimatedBotLocationPixel in white

        Dim intDiameter As Integer 'the diameter of the bot in pixels
        Dim sngZoomedDiameter As Single 'this is the diameter of the bot in pixels for the current zoom and gridsize
        Dim intPixelX As Integer
        Dim intPixelY As Integer

        'prevents multiple threads accessing the form at once
        If Threading.Thread.CurrentThread.Name <> "threadTorreRioTop" Then Exit Sub

        'only draws in white if showmore is true.
        If boolShowMore = True Then
            sngZoomedDiameter = sngBotDiameter * sngZoom / sngGridSize
            intDiameter = CInt(sngZoomedDiameter \ 2)

            'convert from map pixels to on screen location
            intPixelX = CInt(Int(tmcOldBotLocation.X * sngZoom) - intDiameter)
            intPixelY = CInt(Int(tmcOldBotLocation.Y * sngZoom) - intDiameter)
            tmcOldBotLocation = ftnCheckMapArrayLimits(tmcOldBotLocation)

            'don't erase the position if it hasn't been set
            If tmcOldBotLocation.X = 0 And tmcOldBotLocation.Y = 0 Then Exit Sub
            Dim g As Graphics = frmTorreRioTop.myMap.CreateGraphics
            g.DrawArc(Pens.White, intPixelX, intPixelY, sngZoomedDiameter, sngZoomedDiameter, 0, 360)
            g.FillEllipse(Brushes.White, intPixelX, intPixelY, sngZoomedDiameter, sngZoomedDiameter)


            g.Flush()
            g.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Uses the global tbpBotPose, not a parameter. It draws the location uncertainty as a box and
    ''' the heading uncertainty as two short lines.
    ''' </summary>
    Public Sub subDrawBotUncertaintyOutline()
        Dim sngZoomedDiameter As Single 'this is the diameter of the bot in pixels for the current zoom and gridsize
        Dim intPixelX As Integer
        Dim intPixelY As Integer

        If boolShowMore And Not frmTorreRioTop.InvokeRequired Then
            ' The lines are half the zoomed bot diameter long, which is one bot radius.
            sngZoomedDiameter = CSng(0.5 * sngBotDiameter * sngZoom / sngGridSize)

            'convert from map pixels to on screen location
            intPixelX = CInt(Int(tbpBotPose.Location.X * sngZoom))
            intPixelY = CInt(Int(tbpBotPose.Location.Y * sngZoom))

            Dim shtMinimumX, shtMinimumY As Integer
            Dim shtMaximumX, shtMaximumY As Integer

            ' The box spans location plus or minus uncertainty on each axis, clamped to the map.
            ' For example, location (100,50) with uncertainty (4,3) at zoom 2 gives a rectangle at
            ' (192,94) that is 16 by 12 pixels.
            shtMinimumX = CShort(tbpBotPose.Location.X - tbpBotPose.LocationUncertainty.X)
            shtMinimumY = CShort(tbpBotPose.Location.Y - tbpBotPose.LocationUncertainty.Y)
            'make sure these are within limits
            subCheckMapArrayLimits(shtMinimumX, shtMinimumY)

            shtMaximumX = CShort(tbpBotPose.Location.X + tbpBotPose.LocationUncertainty.X)
            shtMaximumY = CShort(tbpBotPose.Location.Y + tbpBotPose.LocationUncertainty.Y)
            subCheckMapArrayLimits(shtMaximumX, shtMaximumY)


            'orientation start point = 1 uncertainty
            Dim g As Graphics = frmTorreRioTop.myMap.CreateGraphics
            g.DrawRectangle(Pens.YellowGreen, shtMinimumX * sngZoom, shtMinimumY * sngZoom, (shtMaximumX - shtMinimumX) * sngZoom, (shtMaximumY - shtMinimumY) * sngZoom)
            ' The two lines mark heading plus and minus the heading uncertainty. CShort rounds
            ' each angle to whole degrees before conversion.
            g.DrawLine(Pens.YellowGreen, _
                                                       intPixelX, _
                                                       intPixelY, _
                                                       CInt(intPixelX + (sngZoomedDiameter * Math.Cos(ftnDegreeToRadian(CShort(tbpBotPose.Orientation + tbpBotPose.OrientationUncertainty))))), _
                                                       CInt(intPixelY - (sngZoomedDiameter * Math.Sin(ftnDegreeToRadian(CShort(tbpBotPose.Orientation + tbpBotPose.OrientationUncertainty))))))
            g.DrawLine(Pens.YellowGreen, _
                                                       CSng(intPixelX), _
                                                       tbpBotPose.Location.Y * sngZoom, _
                                                       CSng(CInt(intPixelX + (sngZoomedDiameter * Math.Cos(ftnDegreeToRadian(CShort(tbpBotPose.Orientation - tbpBotPose.OrientationUncertainty)))))), _
                                                       CSng(CInt(intPixelY - (sngZoomedDiameter * Math.Sin(ftnDegreeToRadian(CShort(tbpBotPose.Orientation - tbpBotPose.OrientationUncertainty)))))))
            g.Flush()
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Marks the destination with a red cross whose arms reach half the zoomed bot diameter from
    ''' the centre.
    ''' </summary>
    Public Sub subDrawDestination(ByVal tmcDestination As typeMapCoordinate)
        'This procedure draws a red cross where the iDestCoord global variable is set to any coordinate.

        Dim sngZoomedDiameter As Single 'this is the diameter of the bot in pixels for the current zoom and gridsize
        Dim pnRedCrossPen As New Pen(Brushes.Red) 'create a pen for drawing with
        Dim intSize As Integer
        Dim intPixelX As Integer
        Dim intPixelY As Integer

        'prevents multiple threads accessing the form at once
        If Threading.Thread.CurrentThread.Name <> "threadTorreRioTop" Then Exit Sub


        ' This is the same zoomed diameter as in subDrawBot, only with the operations in a
        ' different order.
        sngZoomedDiameter = (sngBotDiameter / sngGridSize) * sngZoom
        intSize = CInt(sngZoomedDiameter \ 2)

        'make sure destination is within the limits of the array so that it doesn't cause it to crash
        tmcDestination = ftnCheckMapArrayLimits(tmcDestination)

        'convert from map pixels to on screen location
        intPixelX = CInt(tmcDestination.X * sngZoom)
        intPixelY = CInt(tmcDestination.Y * sngZoom)

        'draw red cross at the iDestCoord location      
        pnRedCrossPen.Width = 8
        pnRedCrossPen.LineJoin = LineJoin.Bevel

        ' The pen is 8 pixels wide at every zoom; only the arm length scales with zoom.
        frmTorreRioTop.myMap.CreateGraphics.DrawLine(pnRedCrossPen, intPixelX - intSize, intPixelY - intSize, intPixelX + intSize, intPixelY + intSize)
        frmTorreRioTop.myMap.CreateGraphics.DrawLine(pnRedCrossPen, intPixelX - intSize, intPixelY + intSize, intPixelX + intSize, intPixelY - intSize)
        pnRedCrossPen.Dispose()
        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()
    
    End Sub

    ''' <summary>
    ''' Draws a line and dot from the bot to a point found from a pose, a range and an angle
    ''' relative to the bot.
    ''' </summary>
    Public Sub subDrawVectorFromBot(ByVal tbpEstimatedPose As typeBotPose, ByVal sngRange As Single, ByVal sngRelativeAngle As Single, ByVal boolGreen As Boolean)
        'This is like the overloaded version only for simplicity just takes a range and angle relative top the robot and draws a map to landmark line and draws the landmark location
        'on its own.

        'only draw showmore info
        If boolShowMore = True And Not frmTorreRioTop.InvokeRequired Then

            Dim tmcLocation As typeMapCoordinate

            tmcLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, sngRelativeAngle, sngRange)
            ' The end point is clamped, so readings beyond the map edge end at the edge.
            tmcLocation = ftnCheckMapArrayLimits(tmcLocation)

            If boolGreen Then
                ' The line starts at the global tbpBotPose, while its end comes from
                ' tbpEstimatedPose; the two only line up when they hold the same location.
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Lime, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLocation.X * sngZoom, tmcLocation.Y * sngZoom)
                subDrawSmallLimeCircle(tmcLocation)
            Else
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Red, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLocation.X * sngZoom, tmcLocation.Y * sngZoom)
                subDrawSmallRedCircle(tmcLocation)
            End If
            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
        End If


    End Sub


    ''' <summary>
    ''' Draws a line from a start point along a range vector, lime when boolGreen is set and red
    ''' otherwise, and finishes with a dot at the end.
    ''' </summary>
    Public Sub subDrawVector(ByVal tmcStartLocation As typeMapCoordinate, ByVal trvVector As typeRangeVector, ByVal boolGreen As Boolean)
        'This sub plots a red line if the object is far away or a green small line in the case of any object within 1 meter of the scanner

        Dim tmcMapLocation As typeMapCoordinate

        'only draw showmore info
        If boolShowMore = True And Not frmTorreRioTop.InvokeRequired Then

            tmcMapLocation = ftnLocationFromLocation(tmcStartLocation, trvVector.sngAngle, trvVector.sngRange)
            ' Only the dot routine holds the end point inside the map; the line runs to the raw
            ' end point.
            If boolGreen Then
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Lime, tmcStartLocation.X * sngZoom, tmcStartLocation.Y * sngZoom, tmcMapLocation.X * sngZoom, tmcMapLocation.Y * sngZoom)
                subDrawSmallLimeCircle(tmcMapLocation)
            Else
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Red, tmcStartLocation.X * sngZoom, tmcStartLocation.Y * sngZoom, tmcMapLocation.X * sngZoom, tmcMapLocation.Y * sngZoom)
                subDrawSmallRedCircle(tmcMapLocation)
            End If
            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' ftnLocationFromLocation takes the angle before the range, the reverse of this overload's
    ''' parameter order.
    ''' </summary>
    Public Sub subDrawVector(ByVal tmcStartLocation As typeMapCoordinate, ByVal sngRange As Single, ByVal sngOrientation As Single, ByVal boolGreen As Boolean)
        'This sub plots a red line if the object is far away or a green small line in the case of any object within 1 meter of the scanner

        Dim tmcMapLocation As typeMapCoordinate

        'only draw showmore info
        If boolShowMore = True And Not frmTorreRioTop.InvokeRequired Then

            tmcMapLocation = ftnLocationFromLocation(tmcStartLocation, sngOrientation, sngRange)
            If boolGreen Then
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Lime, tmcStartLocation.X * sngZoom, tmcStartLocation.Y * sngZoom, tmcMapLocation.X * sngZoom, tmcMapLocation.Y * sngZoom)
                subDrawSmallLimeCircle(tmcMapLocation)
            Else
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Red, tmcStartLocation.X * sngZoom, tmcStartLocation.Y * sngZoom, tmcMapLocation.X * sngZoom, tmcMapLocation.Y * sngZoom)
                subDrawSmallRedCircle(tmcMapLocation)
            End If
            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws a line from the global bot location to a landmark in one of five colours, then
    ''' refreshes the landmark editor if it is open.
    ''' </summary>
    Public Sub subDrawBotToLM(ByVal tmcLM As typeMapCoordinate, ByVal colColor As Color)
        'This sub plots a green line if the object is far away or a gray line in the case of a lm detection

        If boolShowMore = True And Not frmTorreRioTop.InvokeRequired Then
            'make sure locations don't cause the array to crash
            tmcLM = ftnCheckMapArrayLimits(tmcLM)

            ' Only Green, Yellow, Gray and Blue get their own pen; any other colour is drawn red.
            ' Color equality also compares how the colour was made, so a green built from ARGB
            ' values falls through to red.
            If colColor = Color.Green Then
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Green, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLM.X * sngZoom, tmcLM.Y * sngZoom)
            ElseIf colColor = Color.Yellow Then
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Yellow, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLM.X * sngZoom, tmcLM.Y * sngZoom)
            ElseIf colColor = Color.Gray Then
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Gray, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLM.X * sngZoom, tmcLM.Y * sngZoom)
            ElseIf colColor = Color.Blue Then
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Blue, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLM.X * sngZoom, tmcLM.Y * sngZoom)
            Else
                frmTorreRioTop.myMap.CreateGraphics.DrawLine(Pens.Red, tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcLM.X * sngZoom, tmcLM.Y * sngZoom)
            End If

            If frmLandMarkEdit.Visible = True Then
                subDrawLandMark()
                'redraw the entire screen to stop the previous validity box appearing
                frmLandMarkEdit.Refresh()
            End If

            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Reads the landmark and its validity box straight from the editor's up-down controls, so it
    ''' shows what is being edited, not stored data.
    ''' </summary>
    Public Sub subDrawLandMark()
        ' this procedure draws the landmark currently being edited and its validation box
        Dim sngX As Single
        Dim sngY As Single
        Dim sngDiameter As Single
        Dim sngValidX, sngValidY, sngValidWidth, sngValidHeight As Single

        'prevents multiple threads accessing the form at once
        If frmTorreRioTop.InvokeRequired Then Exit Sub

        sngX = CSng(frmLandMarkEdit.UpDnLocX.Value)
        sngY = CSng(frmLandMarkEdit.UpDnLocY.Value)
        subCheckMapArrayLimits(sngX, sngY)

        'get the validation details
        sngValidX = CSng(frmLandMarkEdit.UpDnValidX.Value)
        sngValidY = CSng(frmLandMarkEdit.UpDnValidY.Value)
        ' Only the box corner is clamped; the width and height are drawn as entered and can run
        ' past the map edge.
        subCheckMapArrayLimits(sngValidX, sngValidY)

        sngValidWidth = CSng(frmLandMarkEdit.UpDnValidWidth.Value)
        sngValidHeight = CSng(frmLandMarkEdit.UpDnValidHeight.Value)

        ' The landmark dot is 4 map units wide, so zoom 2 gives 8 pixels, centred on the landmark.
        sngDiameter = 4 * sngZoom

        ' Draw a cornflower blue circle to represent the LM position
        frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.CornflowerBlue, sngX * sngZoom - sngDiameter / 2, sngY * sngZoom - sngDiameter / 2, sngDiameter, sngDiameter, 0, 360)
        frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.CornflowerBlue, sngX * sngZoom - sngDiameter / 2, sngY * sngZoom - sngDiameter / 2, sngDiameter, sngDiameter)

        'draw the validation box around the landmark
        frmTorreRioTop.myMap.CreateGraphics.DrawRectangle(Pens.CornflowerBlue, sngValidX * sngZoom, sngValidY * sngZoom, sngValidWidth * sngZoom, sngValidHeight * sngZoom)

        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()
    End Sub


    ''' <summary>
    ''' Draws one map cell as a filled dot in one of five colours; any other colour is drawn green.
    ''' </summary>
    Public Sub subDrawMapPixel(ByVal intPixelX As Short, ByVal intPixelY As Short, ByVal colPixel As Color)

        If frmTorreRioTop.InvokeRequired Then Exit Sub

        If colPixel = Color.Red Then
            ' The dot is one zoom step wide and its box starts one cell up and left of the
            ' coordinate. For example, X 10 at zoom 3 gives a dot from pixel 27 to 30, ending at
            ' the coordinate's own screen position.
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Red, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Red, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom)
        ElseIf colPixel = Color.Yellow Then
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Yellow, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Yellow, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom)
        ElseIf colPixel = Color.Black Then
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Black, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Black, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom)
        ElseIf colPixel = Color.White Then
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.White, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.White, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom)
        ElseIf colPixel = Color.CornflowerBlue Then
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.CornflowerBlue, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.CornflowerBlue, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom)
        Else
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Green, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Green, intPixelX * sngZoom - sngZoom, intPixelY * sngZoom - sngZoom, sngZoom, sngZoom)
        End If

        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Walks the path grid from the bot cell to the destination, highlighting each step, then
    ''' redraws the bot and destination on top. It runs only in the show-more view.
    ''' </summary>
    Public Sub subShowPath(ByVal tmcDestination As typeMapCoordinate)
        'this shows the shortest path to the current destination
        If boolShowMore = False Then Exit Sub

        'prevents multiple threads accessing the form at once
        If Threading.Thread.CurrentThread.Name <> "threadTorreRioTop" Then Exit Sub


        Dim boolComplete As Boolean = False
        Dim tmcPreviousPonit As typeMapCoordinate
        Dim tmcCurrentPoint As typeMapCoordinate

        ' Int rounds down, so the walk starts in the cell that holds the bot.
        tmcCurrentPoint.X = Int(tbpBotPose.Location.X)
        tmcCurrentPoint.Y = Int(tbpBotPose.Location.Y)

        'set previous to botcoord so that the X and y tests work
        tmcPreviousPonit = tbpBotPose.Location

        'find the first step to the destination
        tmcCurrentPoint = ftnLowestValueNeighbor(tmcCurrentPoint)
        'highlight the path
        subHighLightPathStep(tmcCurrentPoint.X, tmcCurrentPoint.Y)

        'if the curent step = 4096 (pathdestination) or the step is back at the bot then the shortest path has been found 
        While (intPathArray(tmcCurrentPoint.X, tmcCurrentPoint.Y) <> 4096 And tmcCurrentPoint.X <> tmcPreviousPonit.X) Or tmcCurrentPoint.Y <> tmcPreviousPonit.Y
            ' The loop has no step limit; only the stop and shutdown flags end it early.
            If boolStop Or boolShutDown Then Exit While

            tmcPreviousPonit = tmcCurrentPoint
            'find the next step
            tmcCurrentPoint = ftnLowestValueNeighbor(tmcCurrentPoint)
            'highlight the path
            subHighLightPathStep(tmcCurrentPoint.X, tmcCurrentPoint.Y)
        End While

        'redraw the bot and destination to make sure they are on top of the path
        subDrawBot(tbpBotPose)
        subDrawDestination(tmcDestination)
    End Sub


    ''' <summary>
    ''' Marks one path cell with a yellow disc of bot size, centred on the cell.
    ''' </summary>
    Public Sub subHighLightPathStep(ByVal intPathX As Short, ByVal intPathY As Short)
        'this highlights a single step in the path

        If boolShowMore = False Then Exit Sub

        'prevents multiple threads accessing the form at once
        If frmTorreRioTop.InvokeRequired Then Exit Sub

        Dim intRadius As Integer 'the radius of the bot in pixels

        Dim intX As Integer
        Dim intY As Integer

        Dim sngRatio As Single = (sngZoom / sngGridSize)
        ' For example, diameter 30, grid 5 and zoom 2 give a radius of 6, and with X 10 the disc's
        ' left edge is at 14.
        intRadius = CInt((sngBotDiameter * sngRatio) \ 2)

        intX = CInt(intPathX * sngZoom - intRadius)
        intY = CInt(intPathY * sngZoom - intRadius)


        ' The disc size here is rounded by CInt, while the radius above goes through \, so an odd
        ' size can leave the disc off-centre by one pixel.
        frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Yellow, intX, intY, CInt(sngBotDiameter * sngRatio), CInt(sngBotDiameter * sngRatio), 0, 360)
        frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Yellow, intX, intY, CInt(sngBotDiameter * sngRatio), CInt(sngBotDiameter * sngRatio))


        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()
    End Sub


    ''' <summary>
    ''' Draws a lime dot 5 map units wide, centred on a sensor hit. A point at (0,0) is treated as
    ''' no reading and is skipped.
    ''' </summary>
    Public Sub subDrawSmallLimeCircle(ByVal tmcMapLocation As typeMapCoordinate)
        'This procedure draws a small round lime green circle inidcating a detected object within the given pixel
        If boolShowMore = False Then Exit Sub


        'prevents multiple threads accessing the form at once
        If frmTorreRioTop.InvokeRequired Then Exit Sub

        Dim intX As Integer
        Dim intY As Integer
        Dim intSize As Integer


        'don't draw the dot on the centre of the bot
        If tmcMapLocation.X = 0 And tmcMapLocation.Y = 0 Then
            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
            Exit Sub
        End If

        'make sure scalarray is within limits otherwise the program will crash when called by a scan from outside the map edges.
        tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)

        'convert to onscreen coordinates
        intX = CInt((tmcMapLocation.X - 2.5) * sngZoom)
        ' For example, location (40,20) at zoom 2 puts the box at (75,35) with intSize 10.
        intY = CInt((tmcMapLocation.Y - 2.5) * sngZoom)

        'set the diameter of the dot
        intSize = CInt(5 * sngZoom)

        'draw the dot
        frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Lime, intX, intY, intSize, intSize, 0, 360)
        frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Lime, intX, intY, intSize, intSize)

        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Same dot as the lime one, but in red. A call from another thread re-runs this routine on the
    ''' interface thread.
    ''' </summary>
    Public Sub subDrawSmallRedCircle(ByVal tmcMapLocation As typeMapCoordinate)
        'This procedure draws a small round red circle inidcating a detected object within the given pixel

        Dim delDrawSmallRedCircle As DelegateDrawSmallBlueCircle

        ' When called off the interface thread during shutdown, or with show-more off, this
        ' routine does nothing.
        If frmTorreRioTop.InvokeRequired And boolShutDown = False And boolShowMore = True Then
            delDrawSmallRedCircle = New DelegateDrawSmallBlueCircle(AddressOf subDrawSmallRedCircle)
            ' Invoke waits until the drawing is done. The worker then pauses 50 ms, which limits
            ' how fast worker threads can post dots.
            frmTorreRioTop.Invoke(delDrawSmallRedCircle, New Object() {tmcMapLocation})
            System.Threading.Thread.Sleep(50)

        ElseIf boolShowMore = True And frmTorreRioTop.InvokeRequired = False Then

            Dim intX As Integer
            Dim intY As Integer
            Dim intSize As Integer


            'don't draw the dot on the centre of the bot
            If tmcMapLocation.X = 0 And tmcMapLocation.Y = 0 Then
                frmTorreRioTop.myMap.CreateGraphics.Flush()
                frmTorreRioTop.myMap.CreateGraphics.Dispose()
                Exit Sub
            End If

            'make sure scalarray is within limits otherwise the program will crash when called by a scan from outside the map edges.
            tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)

            'convert to onscreen coordinates
            intX = CInt((tmcMapLocation.X - 2.5) * sngZoom)
            intY = CInt((tmcMapLocation.Y - 2.5) * sngZoom)

            'set the diameter of the dot
            intSize = CInt(5 * sngZoom)

            'draw the dot
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Red, intX, intY, intSize, intSize, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Red, intX, intY, intSize, intSize)

            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Same 5-unit dot routine as the lime one, in purple. It does not marshal, so a call from
    ''' another thread draws nothing.
    ''' </summary>
    Public Sub subDrawSmallPurpleCircle(ByVal tmcMapLocation As typeMapCoordinate)
        'This procedure draws a small round Purple circle inidcating a Purple light source seen by the TSOP
        If boolShowMore = False Then Exit Sub

        'prevents multiple threads accessing the form at once
        If frmTorreRioTop.InvokeRequired Then Exit Sub

        Dim intX As Integer
        Dim intY As Integer
        Dim intSize As Integer


        'don't draw the dot on the centre of the bot
        If tmcMapLocation.X = 0 And tmcMapLocation.Y = 0 Then
            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
            Exit Sub
        End If

        'make sure scalarray is within limits otherwise the program will crash when called by a scan from outside the map edges.
        tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)

        'convert to onscreen coordinates
        intX = CInt((tmcMapLocation.X - 2.5) * sngZoom)
        intY = CInt((tmcMapLocation.Y - 2.5) * sngZoom)

        'set the diameter of the dot
        intSize = CInt(5 * sngZoom)

        'draw the dot
        frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Purple, intX, intY, intSize, intSize, 0, 360)
        frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Purple, intX, intY, intSize, intSize)

        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()


    End Sub

    ''' <summary>
    ''' Same 5-unit dot routine as the lime one, in yellow. It does not marshal, so a call from
    ''' another thread draws nothing.
    ''' </summary>
    Public Sub subDrawSmallyellowCircle(ByVal tmcMapLocation As typeMapCoordinate)
        'This procedure draws a small round yellow circle inidcating a IR reflective object seen by the TSOP
        If boolShowMore = False Then Exit Sub

        'prevents multiple threads accessing the form at once
        If frmTorreRioTop.InvokeRequired Then Exit Sub

        Dim intX As Integer
        Dim intY As Integer
        Dim intSize As Integer


        'don't draw the dot on the centre of the bot
        If tmcMapLocation.X = 0 And tmcMapLocation.Y = 0 Then
            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
            Exit Sub
        End If

        'make sure scalarray is within limits otherwise the program will crash when called by a scan from outside the map edges.
        tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)

        'convert to onscreen coordinates
        intX = CInt((tmcMapLocation.X - 2.5) * sngZoom)
        intY = CInt((tmcMapLocation.Y - 2.5) * sngZoom)

        'set the diameter of the dot
        intSize = CInt(5 * sngZoom)

        'draw the dot
        frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Yellow, intX, intY, intSize, intSize, 0, 360)
        frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Yellow, intX, intY, intSize, intSize)

        frmTorreRioTop.myMap.CreateGraphics.Flush()
        frmTorreRioTop.myMap.CreateGraphics.Dispose()


    End Sub


    ''' <summary>
    ''' Same as the red dot, in blue, including the marshalling to the interface thread and the 50
    ''' ms pause.
    ''' </summary>
    Public Sub subDrawSmallBlueCircle(ByVal tmcMapLocation As typeMapCoordinate)
        'This procedure draws a small round blue circle inidcating a detected object within the given pixel
        Dim delDrawSmallBlueCircle As DelegateDrawSmallBlueCircle

        If frmTorreRioTop.InvokeRequired And boolShutDown = False And boolShowMore = True Then
            delDrawSmallBlueCircle = New DelegateDrawSmallBlueCircle(AddressOf subDrawSmallBlueCircle)
            frmTorreRioTop.Invoke(delDrawSmallBlueCircle, New Object() {tmcMapLocation})

            System.Threading.Thread.Sleep(50)

        ElseIf boolShowMore = True And frmTorreRioTop.InvokeRequired = False Then


            Dim intX As Integer
            Dim intY As Integer
            Dim intSize As Integer


            'don't draw the dot on the centre of the bot
            If tmcMapLocation.X = 0 And tmcMapLocation.Y = 0 Then
                frmTorreRioTop.myMap.CreateGraphics.Flush()
                frmTorreRioTop.myMap.CreateGraphics.Dispose()
                Exit Sub
            End If

            'make sure scalarray is within limits otherwise the program will crash when called by a scan from outside the map edges.
            tmcMapLocation = ftnCheckMapArrayLimits(tmcMapLocation)

            'convert to onscreen coordinates
            intX = CInt((tmcMapLocation.X - 2.5) * sngZoom)
            intY = CInt((tmcMapLocation.Y - 2.5) * sngZoom)

            'set the diameter of the dot
            intSize = CInt(5 * sngZoom)

            'draw the dot
            frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Blue, intX, intY, intSize, intSize, 0, 360)
            frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Blue, intX, intY, intSize, intSize)

            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
        End If
    End Sub

#Region "not used"
    ''' <summary>
    ''' Marks a bumper contact as a dot one bot radius from the estimated pose, in the given
    ''' direction relative to the bot.
    ''' </summary>
    Public Sub subDrawBumperSwitch(ByVal tbpEstimatedPose As typeBotPose, ByVal sngRelativeAngle As Single)
        ' this procedure draws a red dot where the bumpers are.
        Dim sngDiameter As Single 'the diameter of the bumper dot
        Dim tmcLocation As typeMapCoordinate

        If boolShowMore = True And Not frmTorreRioTop.InvokeRequired Then

            ' draws a small dot to represent the bumper switch being hit
            sngDiameter = sngBotDiameter / sngGridSize / 4 * sngZoom

            ' The dot is a quarter of the zoomed bot diameter. For example, diameter 30, grid 5
            ' and zoom 2 give 3 pixels.
            tmcLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, sngRelativeAngle, sngBotRadius)


            'don't draw anything if the coordinate is invalid
            If Not (tmcLocation.X = 0 And tmcLocation.Y = 0) Then
                'draw the red dot
                frmTorreRioTop.myMap.CreateGraphics.DrawArc(Pens.Red, tmcLocation.X * sngZoom - sngBotRadius, tmcLocation.Y * sngZoom - sngBotRadius, sngDiameter, sngDiameter, 0, 360)
                frmTorreRioTop.myMap.CreateGraphics.FillEllipse(Brushes.Red, tmcLocation.X * sngZoom - sngBotRadius, tmcLocation.Y * sngZoom - sngBotRadius, sngDiameter, sngDiameter)
            End If


            frmTorreRioTop.myMap.CreateGraphics.Flush()
            frmTorreRioTop.myMap.CreateGraphics.Dispose()
        End If
    End Sub


#End Region

#End Region

End Module
End Namespace
