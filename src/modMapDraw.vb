' Paints the robot, its pose uncertainty, the destination marker, the planned path, landmarks, map
' cells and sensor or LiDAR rays onto the map control. Each call draws through a fresh Graphics
' from myMap. Map coordinates become screen pixels by multiplying by sngZoom, and the robot's
' on-screen size comes from intBotRadiusZoom and intBotDiameterZoom. subDrawBot uses
' tbpPreviousPose to paint the old robot disc white before drawing the new one, then adds the
' uncertainty outline and the sensor vector. subDrawPath walks lowest-value neighbours from the
' robot to the destination, and subDrawScanVectors draws each ray through subDrawVector and
' subDrawSmallCircle.
Imports System.Drawing.Drawing2D

Module modMapDraw
    ''' <summary>
    ''' Pose last drawn by subDrawBot, in map units; it decides whether the old disc must be erased
    ''' and is overwritten on every draw.
    ''' </summary>
    Public tbpPreviousPose As typeBotPose
    Public Sub subDrawBot()

        'Draws The Bot On The Map

        Try
            Dim intMapBotX, intMapBotY As Integer

            ' Only the location is compared, so a turn on the spot leaves the old disc and heading
            ' line in place and draws the new ones over them.
            If (tbpBotPose.Location.X = tbpPreviousPose.Location.X) And (tbpBotPose.Location.Y = tbpPreviousPose.Location.Y) Then
                'Do not redraw robot so there will be a history of what the robot has seen.

            Else
                'Erase the robot

                intMapBotX = CInt(tbpPreviousPose.Location.X * sngZoom)
                intMapBotY = CInt(tbpPreviousPose.Location.Y * sngZoom)

                tbpPreviousPose = tbpBotPose

                With frmTorreRioTop.frmMain.myMap
                    ' White outline and fill cover the old disc, along with any path steps or
                    ' vectors drawn inside that circle.
                    .CreateGraphics().DrawArc(Pens.White, intMapBotX - intBotRadiusZoom, intMapBotY - intBotRadiusZoom, intBotDiameterZoom, intBotDiameterZoom, 0, 360)
                    .CreateGraphics().FillEllipse(Brushes.White, intMapBotX - intBotRadiusZoom, intMapBotY - intBotRadiusZoom, intBotDiameterZoom, intBotDiameterZoom)
                End With

            End If

            intMapBotX = CInt(tbpBotPose.Location.X * sngZoom)
            intMapBotY = CInt(tbpBotPose.Location.Y * sngZoom)

            ' 0.017453 is about pi/180, so degrees become radians; for example 90 degrees gives
            ' about 1.5708.
            Dim sngBotOrientationR As Single = CSng(tbpBotPose.Orientation * 0.017453)

            tbpPreviousPose = tbpBotPose

            With frmTorreRioTop.frmMain.myMap
                .CreateGraphics().DrawArc(Pens.Green, intMapBotX - intBotRadiusZoom, intMapBotY - intBotRadiusZoom, intBotDiameterZoom, intBotDiameterZoom, 0, 360)
                .CreateGraphics().FillEllipse(Brushes.Green, intMapBotX - intBotRadiusZoom, intMapBotY - intBotRadiusZoom, intBotDiameterZoom, intBotDiameterZoom)
                ' Heading line runs from the centre to the rim, and Y is subtracted because screen
                ' Y grows downward; with centre (100,100) and radius 10, orientation 0 ends at
                ' (110,100) and 90 ends at (100,90).
                .CreateGraphics().DrawLine(Pens.Yellow, intMapBotX, intMapBotY, CInt(intMapBotX + intBotRadiusZoom * Math.Cos(sngBotOrientationR)), CInt(intMapBotY - intBotRadiusZoom * Math.Sin(sngBotOrientationR)))
            End With

            'Draw Bot Uncertainty Outline
            If Not (tmiMoveInfo.boolBotIsMoving) Then subDrawBotUncertaintyOutline(intMapBotX, intMapBotY)

            ' The sensor vector has length sngBotRadius_i at intHeadAngle, relative to the robot's
            ' heading.
            If boolHeroSelected Then
                'Draw Sensor Read Vector
                subDrawVectorFromBot(tbpBotPose, sngBotRadius_i, intHeadAngle, Color.White)
            End If

        Catch ex As Exception

            ' Any failure is logged with the elapsed time, and drawing stops wherever it had
            ' reached.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDrawBot :  " & ex.ToString)
            Exit Sub

        End Try
    End Sub
    ''' <summary>
    ''' Draws a rectangle of plus or minus LocationUncertainty around the location, plus two rays at
    ''' Orientation plus and minus OrientationUncertainty, forming a wedge. intZoomBotX and
    ''' intZoomBotY are already screen pixels, while the rectangle is built in map units and scaled
    ''' here.
    ''' </summary>
    Public Sub subDrawBotUncertaintyOutline(ByRef intZoomBotX As Integer, intZoomBotY As Integer)
        'Draw rectangle outline of bot location uncertainty

        Dim sngOrientationR_i1, sngOrientationR_i2 As Single
        Dim intX1, intY1, intX2, intY2 As Integer

        sngOrientationR_i1 = ((tbpBotPose.Orientation + tbpBotPose.OrientationUncertainty) * 0.017453)
        sngOrientationR_i2 = ((tbpBotPose.Orientation - tbpBotPose.OrientationUncertainty) * 0.017453)

        ' For example, location (50,40) with uncertainty (3,2) at zoom 2 gives a rectangle at
        ' (94,76) that is 12 wide and 8 high.
        intX1 = tbpBotPose.Location.X - tbpBotPose.LocationUncertainty.X
        intY1 = tbpBotPose.Location.Y - tbpBotPose.LocationUncertainty.Y
        intX2 = tbpBotPose.Location.X + tbpBotPose.LocationUncertainty.X
        intY2 = tbpBotPose.Location.Y + tbpBotPose.LocationUncertainty.Y
        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawRectangle(System.Drawing.Pens.YellowGreen, intX1 * sngZoom, intY1 * sngZoom, (intX2 - intX1) * sngZoom, (intY2 - intY1) * sngZoom)

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawLine(Pens.YellowGreen, intZoomBotX, intZoomBotY, CInt(intZoomBotX + intBotRadiusZoom * Math.Cos(sngOrientationR_i1)), CInt(intZoomBotY - intBotRadiusZoom * Math.Sin(sngOrientationR_i1)))
        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawLine(Pens.YellowGreen, intZoomBotX, intZoomBotY, CInt(intZoomBotX + intBotRadiusZoom * Math.Cos(sngOrientationR_i2)), CInt(intZoomBotY - intBotRadiusZoom * Math.Sin(sngOrientationR_i2)))

    End Sub
    ''' <summary>
    ''' Marks the destination with an X of two red, 8-pixel-wide diagonals spanning the robot's
    ''' zoomed diameter and centred on the target; the pen is disposed after use.
    ''' </summary>
    Public Sub subDrawDestination(ByRef tmcDestination As typeMapCoordinate)
        'Draws A Line At The Destination

        Dim pnDestinationColor As New Pen(Brushes.Red)
        Dim intDestinationX As Integer = CInt(tmcDestination.X * sngZoom)
        Dim intDestinationY As Integer = CInt(tmcDestination.Y * sngZoom)

        pnDestinationColor.Width = 8
        pnDestinationColor.LineJoin = LineJoin.Bevel

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawLine(pnDestinationColor, intDestinationX - intBotRadiusZoom, intDestinationY - intBotRadiusZoom, intDestinationX + intBotRadiusZoom, intDestinationY + intBotRadiusZoom)
        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawLine(pnDestinationColor, intDestinationX - intBotRadiusZoom, intDestinationY + intBotRadiusZoom, intDestinationX + intBotRadiusZoom, intDestinationY - intBotRadiusZoom)
        pnDestinationColor.Dispose()
    End Sub
    ''' <summary>
    ''' The end point comes from ftnLocationFromEstimatedPose, using a range and an angle relative
    ''' to the given pose, but the line starts at the global tbpBotPose location.
    ''' </summary>
    Public Sub subDrawVectorFromBot(ByRef tbpEstimatedPose As typeBotPose, ByRef sngRange As Single, ByRef sngRelativeAngle As Single, ByRef colVector As Color)
        'Draw Line from location of bot and a given Range And relative Angle to The Bot

        Dim tmcEndLocation As typeMapCoordinate

        tmcEndLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, sngRelativeAngle, sngRange)

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawLine(New Pen(colVector), tbpBotPose.Location.X * sngZoom, tbpBotPose.Location.Y * sngZoom, tmcEndLocation.X * sngZoom, tmcEndLocation.Y * sngZoom)

    End Sub
    ''' <summary>
    ''' sngOrientation is an absolute map angle here; the end point is marked with a small filled
    ''' circle of the same colour.
    ''' </summary>
    Public Sub subDrawVector(ByRef tmcStartLocation As typeMapCoordinate, ByRef sngRange As Single, ByRef sngOrientation As Single, ByRef colVector As Color)
        'Draw Line from Start Location From Given Angle To Given Range

        Dim tmcEndLocation As typeMapCoordinate

        tmcEndLocation = ftnLocationFromLocation(tmcStartLocation, sngOrientation, sngRange)
        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawLine(New Pen(colVector), tmcStartLocation.X * sngZoom, tmcStartLocation.Y * sngZoom, tmcEndLocation.X * sngZoom, tmcEndLocation.Y * sngZoom)
        subDrawSmallCircle(tmcEndLocation, colVector)
    End Sub
    ''' <summary>
    ''' Reads a landmark position and its validity rectangle from frmLandMarkEdit, then draws the
    ''' landmark as a blue dot 4 map units across and draws the rectangle around it.
    ''' </summary>
    Public Sub subDrawLandMark()
        Dim sngLandMarkX, sngLandMarkY, sngValidMinX_i, sngValidMinY_i, sngValidMaxX_i, sngValidMaxY_i, sngLandMarkDiameter As Single

        sngLandMarkX = CSng(frmLandMarkEdit.UpDnLocX.Value)
        sngLandMarkY = CSng(frmLandMarkEdit.UpDnLocY.Value)

        ' Clamps the landmark into the map; X = 500 on a 400-wide map becomes 399, and a negative
        ' value becomes 0.
        sngLandMarkX = Math.Max(Math.Min(sngLandMarkX, intMapWidth - 1), 0)
        sngLandMarkY = Math.Max(Math.Min(sngLandMarkY, intMapHeight - 1), 0)


        sngValidMinX_i = CSng(frmLandMarkEdit.UpDnValidX.Value)
        sngValidMinY_i = CSng(frmLandMarkEdit.UpDnValidY.Value)

        sngValidMinX_i = Math.Max(Math.Min(sngValidMinX_i, intMapWidth - 1), 0)

        'make sure min is less than max
        sngValidMinY_i = Math.Max(Math.Min(sngLandMarkY, sngValidMinY_i - 1), 0)

        ' The validity width and height are used directly as the rectangle size, with no clamping.
        sngValidMaxX_i = CSng(frmLandMarkEdit.UpDnValidWidth.Value)
        sngValidMaxY_i = CSng(frmLandMarkEdit.UpDnValidHeight.Value)


        ' The diameter is scaled by the zoom, and the centre is shifted back by half of it so the
        ' dot is centred on the landmark.
        sngLandMarkDiameter = 4 * sngZoom

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawArc(System.Drawing.Pens.CornflowerBlue, (sngLandMarkX * sngZoom) - (sngLandMarkDiameter / 2), (sngLandMarkY * sngZoom) - (sngLandMarkDiameter / 2), sngLandMarkDiameter, sngLandMarkDiameter, 0, 360)
        frmTorreRioTop.frmMain.myMap.CreateGraphics().FillEllipse(System.Drawing.Brushes.CornflowerBlue, (sngLandMarkX * sngZoom) - (sngLandMarkDiameter / 2), (sngLandMarkY * sngZoom) - (sngLandMarkDiameter / 2), sngLandMarkDiameter, sngLandMarkDiameter)

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawRectangle(Pens.CornflowerBlue, sngValidMinX_i * sngZoom, sngValidMinY_i * sngZoom, sngValidMaxX_i * sngZoom, sngValidMaxY_i * sngZoom)
    End Sub
    ''' <summary>
    ''' Fills one map cell with a single colour. The arguments are ByRef, so the clamping below also
    ''' changes the caller's variables.
    ''' </summary>
    Public Sub subDrawMapPixel(ByRef intPixelX As Integer, ByRef intPixelY As Integer, ByRef colPixel As Color)
        'Draws A Homogeneous Color Rectangle Padded For Outline

        intPixelX = Math.Max(Math.Min(intPixelX, intMapWidth - 1), 0)
        intPixelY = Math.Max(Math.Min(intPixelY, intMapHeight - 1), 0)

        Dim bshFill As Brush = New SolidBrush(colPixel)
        Dim pnBorder As Pen = New Pen(colPixel)
        Dim intPixelXa, intPixelYa As Integer

        ' The cell is drawn one zoom step up and to the left of x*zoom; for x = 10 at zoom 3 it
        ' starts at 27 and spans 3 pixels.
        intPixelXa = CInt(intPixelX * sngZoom - sngZoom)
        intPixelYa = CInt(intPixelY * sngZoom - sngZoom)

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawRectangle(pnBorder, intPixelXa, intPixelYa, sngZoom, sngZoom)
        frmTorreRioTop.frmMain.myMap.CreateGraphics().FillRectangle(bshFill, intPixelXa, intPixelYa, sngZoom, sngZoom)
    End Sub
    ''' <summary>
    ''' Follows ftnLowestValueNeighbor from the robot's location, drawing a yellow circle at each
    ''' step and marking visited cells in boolThisCellOnPath. The array is ReDimmed to bounds
    ''' 0..intMapWidth and 0..intMapHeight.
    ''' </summary>
    Public Sub subDrawPath(ByRef tmcDestination As typeMapCoordinate)
        'Draws A Path From Start To End Location Where Assigned (Orientation Is Ignored)

        Dim tmcCurrentPathPoint, tmcPrevPathPoint As typeMapCoordinate
        Dim dtmSafetyTime As Date

        Try
            'Initializes The Array Of Booleans To False
            ReDim boolThisCellOnPath(intMapWidth, intMapHeight)
            'Sets The Start Location
            tmcCurrentPathPoint = ftnLowestValueNeighbor(tbpBotPose.Location)

            ' The first neighbour is drawn but is not marked in boolThisCellOnPath; only cells
            ' reached inside the loop are marked.
            subDrawPathStep(tmcCurrentPathPoint.X, tmcCurrentPathPoint.Y)

            'Continues Moving Along The Lowest Value Neighboring Location Until The End Location Is Reached
            dtmSafetyTime = Now.AddMilliseconds(1000)       'One Second To Complete Path

            ' The walk stops when it reaches the destination, when the neighbour search returns
            ' the same cell (no lower neighbour), after one second, or on shutdown.
            Do Until ((tmcCurrentPathPoint.X = tmcDestination.X) And (tmcCurrentPathPoint.Y = tmcDestination.Y)) Or
                    ((tmcCurrentPathPoint.X = tmcPrevPathPoint.X) And (tmcCurrentPathPoint.Y = tmcPrevPathPoint.Y)) Or
                    (Now >= dtmSafetyTime) Or
                    boolShutDown
                'Next Call To ftnLowestValueNeighbor(CurrentPoint)
                tmcPrevPathPoint = tmcCurrentPathPoint
                tmcCurrentPathPoint = ftnLowestValueNeighbor(tmcCurrentPathPoint)
                ' Marks the cell just reached as part of the path.
                boolThisCellOnPath(tmcCurrentPathPoint.X, tmcCurrentPathPoint.Y) = True

                subDrawPathStep(tmcCurrentPathPoint.X, tmcCurrentPathPoint.Y)

            Loop
            'Error Message For Timed Out Destination
            If (Now >= dtmSafetyTime) Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subDrawPath :  timeOut")
            ' The destination X is drawn even when the walk stalled or timed out.
            subDrawDestination(tmcDestination)

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDrawPath :  " & ex.ToString)
            Exit Sub

        End Try

    End Sub
    ''' <summary>
    ''' Subtracting the zoomed radius from the scaled position centres a circle of the robot's
    ''' diameter on the path cell.
    ''' </summary>
    Public Sub subDrawPathStep(ByRef intPathX As Integer, ByRef intPathY As Integer)
        Dim intMapPathX, intmapPathY As Integer

        intMapPathX = CInt(intPathX * sngZoom - intBotRadiusZoom)
        intmapPathY = CInt(intPathY * sngZoom - intBotRadiusZoom)

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawArc(Pens.Yellow, intMapPathX, intmapPathY, intBotDiameterZoom, intBotDiameterZoom, 0, 360)
    End Sub
    ''' <summary>
    ''' Shifting by 2.5 map units centres a circle 5 units wide; at location (20,30) and zoom 2, its
    ''' top-left corner is (35,55) and its diameter is 10.
    ''' </summary>
    Public Sub subDrawSmallCircle(ByRef tmcMapLocation As typeMapCoordinate, ByRef colCircle As Color)
        'Draws A Five Pixel Wide Circle With Two Pixel Offset From The Map Location

        Dim intFillX, intFillY, intSmallCircleDiameter As Integer

        intFillX = CInt((tmcMapLocation.X - 2.5) * sngZoom)
        intFillY = CInt((tmcMapLocation.Y - 2.5) * sngZoom)
        intSmallCircleDiameter = CInt(5 * sngZoom)

        frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawArc(New Pen(colCircle), intFillX, intFillY, intSmallCircleDiameter, intSmallCircleDiameter, 0, 360)
        frmTorreRioTop.frmMain.myMap.CreateGraphics().FillEllipse(New SolidBrush(colCircle), intFillX, intFillY, intSmallCircleDiameter, intSmallCircleDiameter)
    End Sub
    ''' <summary>
    ''' Marks a bumper hit at the robot's radius in the given relative direction. An end location of
    ''' exactly (0,0) is treated as no result and nothing is drawn.
    ''' </summary>
    Public Sub subDrawBumperSwitch(ByRef tbpEstimatedPose As typeBotPose, ByRef sngRelativeAngle As Single)
        'Draws a small filled circle where the bumper switch is pressed

        Dim tmcEndLocation As typeMapCoordinate
        ' The circle size is half the robot radius, in zoomed pixels.
        Dim sngSize As Single = (sngBotRadius_i / 2) * sngZoom

        tmcEndLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, sngRelativeAngle, sngBotRadius_i)
        If Not (tmcEndLocation.X = 0 And tmcEndLocation.Y = 0) Then
            frmTorreRioTop.frmMain.myMap.CreateGraphics().DrawArc(Pens.Red, (tmcEndLocation.X * sngZoom) - sngBotRadius_i, (tmcEndLocation.Y * sngZoom) - sngBotRadius_i, sngSize, sngSize, 0, 360)
            frmTorreRioTop.frmMain.myMap.CreateGraphics().FillEllipse(Brushes.Red, (tmcEndLocation.X * sngZoom) - sngBotRadius_i, (tmcEndLocation.Y * sngZoom) - sngBotRadius_i, sngSize, sngSize)
        End If

    End Sub
    ''' <summary>
    ''' Rays start from the LiDAR position, offset from the pose by tmcScanVectorOffset. Entries 0
    ''' to 639 of trvScanVectors are sampled, and only those with a positive range are drawn, each
    ''' at the pose orientation plus the entry's own angle.
    ''' </summary>
    Public Sub subDrawScanVectors(ByRef tbpPose As typeBotPose, ByRef colVector As Color)
        'Draw On Map The LiDAR Reads On The Map

        Dim tmcLidarStartLocation As typeMapCoordinate
        Dim intScanVectorCount As Integer
        Dim intVectorAngleStep As Integer
        Dim sngScanVectorAngle As Single

        tmcLidarStartLocation = ftnLocationFromEstimatedPose(tbpPose, tmcScanVectorOffset)

        If Not boolHeroSelected Then
            ' Without hero mode, only every second sampled beam is shown; with intBeamStep = 4
            ' that draws indices 0, 8, ... 632, which is 80 rays instead of 160. intBeamStep must
            ' be at least 1 for these loops to advance.
            intVectorAngleStep = 2 * intBeamStep
            For intScanVectorCount = 0 To 639 Step intVectorAngleStep
                If (trvScanVectors(intScanVectorCount).sngRange_i > 0) Then
                    sngScanVectorAngle = tbpPose.Orientation + trvScanVectors(intScanVectorCount).sngAngle
                    subDrawVector(tmcLidarStartLocation, trvScanVectors(intScanVectorCount).sngRange_i, sngScanVectorAngle, colVector)
                End If
            Next

        Else

            intVectorAngleStep = intBeamStep

            For intScanVectorCount = 0 To 639 Step intVectorAngleStep
                If (trvScanVectors(intScanVectorCount).sngRange_i > 0) Then
                    sngScanVectorAngle = tbpPose.Orientation + trvScanVectors(intScanVectorCount).sngAngle
                    subDrawVector(tmcLidarStartLocation, trvScanVectors(intScanVectorCount).sngRange_i, sngScanVectorAngle, colVector)
                End If
            Next
        End If
    End Sub
End Module
