''' <summary>
''' Turns the map bitmap into per-cell arrays and then into a wall-distance field for one particle
''' layer. subConvertMapToArrays copies the bitmap bytes, classifies each cell by one byte of its
''' pixel, and releases the bitmap. It then runs subInitializeDistanceFromWallSquaredArray and
''' subGenerateDistanceFromWallSquaredArray in that order, which matters because the generate step
''' only ever lowers the values that the initialize step sets.
''' </summary>
Module modMapArray
    ''' <summary>
    ''' Each call rebuilds the arrays from scratch: ReDim without Preserve clears every layer, so
    ''' occupancy set earlier for any particle is lost.
    ''' </summary>
    Public Sub subConvertMapToArrays(ByRef intParticleNumber As Integer)
        'on entry:  Map Must Be unlocked
        Dim bmdMapData As System.Drawing.Imaging.BitmapData
        Dim intColorByteCount As Integer
        Dim intPixel As Integer
        Dim intPixelYOffset As Integer
        Dim intPixelXOffset As Integer
        Dim byteColor As Byte

        strStatusDriving = "Generating Map Array"
        ' The first index runs 0 to 32, giving 33 layers indexed by particle number.
        ReDim intDistanceFromWallSquaredArray_i2(32, intMapWidth, intMapHeight)
        ReDim boolOccupiedCell(32, intMapWidth, intMapHeight)
        ReDim boolGreySpace(intMapWidth, intMapHeight)
        ReDim boolNoGo(intMapWidth, intMapHeight)

        bmdMapData = ftnLockMap()
        ' The absolute stride is used because a bottom-up bitmap reports a negative one; the
        ' buffer then covers every row.
        intColorByteCount = Math.Abs(bmdMapData.Stride) * intMapHeight
        Dim byteColorBuffer(intColorByteCount - 1) As Byte

        'Copy the values into the array
        Runtime.InteropServices.Marshal.Copy(bmdMapData.Scan0, byteColorBuffer, 0, intColorByteCount)
        ' Rows are stepped at four bytes per pixel, so a pixel starts at y times width times 4,
        ' plus x times 4.
        intPixelYOffset = intMapWidth * 4
        If Not (boolSlamMode) Then
            ReDim boolGreySpace(intMapWidth, intMapHeight)
            ReDim boolNoGo(intMapWidth, intMapHeight)
            For intPixelXCoordinate = 0 To intMapWidth - 1
                ' The +1 picks the second byte of each pixel; for width 100, pixel (2,3) is read
                ' at 400*3 + 9 = 1209.
                intPixelXOffset = (intPixelXCoordinate * 4) + 1
                For intPixelYCoordinate = 0 To intMapHeight - 1
                    intPixel = (intPixelYOffset * intPixelYCoordinate) + intPixelXOffset   'find rgb values
                    byteColor = byteColorBuffer(intPixel)
                    ' Byte 0 marks a wall in this particle's layer; every other cell keeps the
                    ' False that ReDim gave it.
                    If byteColor = 0 Then
                        boolOccupiedCell(intParticleNumber, intPixelXCoordinate, intPixelYCoordinate) = True
                    Else
                        ' Only the exact values 223 and 1 set grey or no-go; any other non-zero
                        ' byte leaves both False.
                        boolGreySpace(intPixelXCoordinate, intPixelYCoordinate) = (byteColor = 223)
                        boolNoGo(intPixelXCoordinate, intPixelYCoordinate) = byteColor = 1
                    End If
                Next
            Next
        Else
            ' In SLAM mode every cell is written to layer 0, whatever intParticleNumber is.
            ReDim byteParticleMapOccupencyOdds(32, intMapWidth, intMapHeight)
            For intPixelXCoordinate = 0 To intMapWidth - 1
                intPixelXOffset = (intPixelXCoordinate * 4) + 1
                For intPixelYCoordinate = 0 To intMapHeight - 1
                    intPixel = (intPixelYOffset * intPixelYCoordinate) + intPixelXOffset   'find rgb values
                    byteColor = byteColorBuffer(intPixel)
                    ' Byte 0 gives occupied with odds 255, byte 255 gives free with odds 0, and
                    ' any other byte gives free with odds 16.
                    If byteColor = 0 Then
                        boolOccupiedCell(0, intPixelXCoordinate, intPixelYCoordinate) = True
                        byteParticleMapOccupencyOdds(0, intPixelXCoordinate, intPixelYCoordinate) = 255
                    ElseIf byteColor = 255 Then
                        boolOccupiedCell(0, intPixelXCoordinate, intPixelYCoordinate) = False
                        byteParticleMapOccupencyOdds(0, intPixelXCoordinate, intPixelYCoordinate) = 0
                    Else
                        boolOccupiedCell(0, intPixelXCoordinate, intPixelYCoordinate) = False
                        byteParticleMapOccupencyOdds(0, intPixelXCoordinate, intPixelYCoordinate) = 16
                    End If
                Next
            Next
        End If

        subUnLockMap(bmdMapData)
        subInitializeDistanceFromWallSquaredArray()
        subGenerateDistanceFromWallSquaredArray(intParticleNumber)
        strStatusDriving = "Map Array Generated "
    End Sub
    Public Sub subInitializeDistanceFromWallSquaredArray()
        Dim intGenerationIndex As Integer

        For intGenerationIndex = 0 To 31
            For intPixelXCoordinate = 0 To intMapWidth - 1
                For intPixelYCoordinate = 0 To intMapHeight - 1
                    intDistanceFromWallSquaredArray_i2(intGenerationIndex, intPixelXCoordinate, intPixelYCoordinate) = intTotallySafeDistanceFromWallSquared_i2
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Lowers each cell of one layer to the smallest intSquareDistanceArray_i2 entry over all
    ''' wall-edge cells whose square window covers it; cells outside every window keep their initial
    ''' value.
    ''' </summary>
    Public Sub subGenerateDistanceFromWallSquaredArray(ByRef intParticleNumber As Integer)
        Dim intGenerationIndex As Integer
        Dim intScanRadiusSquared As Integer
        Dim intStartPixelYCoordinate As Integer
        Dim intEndPixelYCoordinate As Integer
        Dim intPixelYCoordinate As Integer
        Dim intPixelXCoordinate As Integer
        Dim intStartPixelXCoordinate As Integer
        Dim intEndPixelXCoordinate As Integer

        ' Other particles use sngOneSigma rounded by CInt, so 2.6 gives a half-width of 3.
        If intParticleNumber = intBestParticle Then
            intScanRadiusSquared = intTotallySafeDistanceFromWall_i - 1
        Else
            intScanRadiusSquared = CInt(sngOneSigma)
        End If
        ' Skipping the outer ring keeps the plus-or-minus-one neighbour reads inside the array.
        For intPixelXCoordinate = 1 To intMapWidth - 2 'for sides adjoining wall squares
            For intPixelYCoordinate = 1 To intMapHeight - 2 'for locations holding occupied squares
                If (boolOccupiedCell(intParticleNumber, intPixelXCoordinate, intPixelYCoordinate)) Then
                    ' Only wall cells with at least one open side among their four neighbours
                    ' spread distances.
                    If Not (boolOccupiedCell(intParticleNumber, intPixelXCoordinate, intPixelYCoordinate + 1) And boolOccupiedCell(intParticleNumber, intPixelXCoordinate, intPixelYCoordinate - 1) And boolOccupiedCell(intParticleNumber, intPixelXCoordinate + 1, intPixelYCoordinate) And boolOccupiedCell(intParticleNumber, intPixelXCoordinate - 1, intPixelYCoordinate)) Then
                        ' The window is clamped to the map, so a half-width of 3 around x = 1
                        ' covers columns 0 to 4.
                        intStartPixelXCoordinate = Math.Max(intPixelXCoordinate - intScanRadiusSquared, 0)
                        intEndPixelXCoordinate = Math.Min(intPixelXCoordinate + intScanRadiusSquared, intMapWidth - 1)
                        For intCalculationPixelXCoordinate = intStartPixelXCoordinate To intEndPixelXCoordinate
                            intGenerationIndex = Math.Abs(intCalculationPixelXCoordinate - intPixelXCoordinate)
                            intStartPixelYCoordinate = Math.Max(intPixelYCoordinate - intScanRadiusSquared, 0)
                            intEndPixelYCoordinate = Math.Min(intPixelYCoordinate + intScanRadiusSquared, intMapHeight - 1)
                            For intCalculationPixelYCoordinate = intStartPixelYCoordinate To intEndPixelYCoordinate
                                ' Taking the minimum lets windows overlap: a cell two columns and
                                ' one row from an edge cell ends at most at entry (2,1).
                                intDistanceFromWallSquaredArray_i2(intParticleNumber, intCalculationPixelXCoordinate, intCalculationPixelYCoordinate) = Math.Min(intDistanceFromWallSquaredArray_i2(intParticleNumber, intCalculationPixelXCoordinate, intCalculationPixelYCoordinate), intSquareDistanceArray_i2(intGenerationIndex, Math.Abs(intCalculationPixelYCoordinate - intPixelYCoordinate)))
                            Next
                        Next
                    End If
                End If
            Next
        Next
    End Sub
End Module
