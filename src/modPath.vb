Option Explicit On
''' <summary>
''' Fills intPathArray with travel costs spreading out from the destination, then walks down those
''' costs to pick a target pose and a move type. Cell values fall into bands: up to &amp;H400 is a
''' free cell not yet reached, &amp;H1001 is the destination, higher values are reached cells,
''' &amp;HEFFF is inside the bot's radius of a wall and &amp;HFFFF (plus any grey surcharge) is an
''' obstacle.
''' </summary>
Module modPath



#Region "Viterbi Path To Destination"
    ''' <summary>
    ''' The index is a total cost that subUpdateCellNeighbors wrote into a cell. There is one entry
    ''' for every UShort value, so costs from 0 to UShort.MaxValue can be flagged.
    ''' </summary>
    Private boolCostIsUsed(UShort.MaxValue) As Boolean 'This array is used to see if the cost from a Position is in use before trying to save to that location
#End Region


    ''' <summary>
    ''' Returns False when the flood runs out of costs or passes 5 s, when ftnStuckInWall returns
    ''' True, or on an exception. The loop conditions also watch boolStop and boolShutDown.
    ''' </summary>
    Public Function ftnGeneratePathToDestination(ByRef tmcDestination As typeMapCoordinate,
                                                 ByRef tmcStartLocation As typeMapCoordinate
                                                 ) As Boolean

        Dim ari2AddressNeighbors(,) As Integer 'Array used to check, reset and add neighbors to the queue
        Dim intCurrentLocationCost As Integer 'the current cost of a location
        Dim intNextLocationCost As Integer 'the cost of a neighbor location

        Dim intLoopCounter As Integer 'used to protect against getting stuck in a loop
        Dim dteTimeOut As DateTime  'Used in catching any possible hung loops
        Dim strDebugHeader As String
        Try


            ftnGeneratePathToDestination = False 'Assume failure
            If boolDebugPath Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---------------------- ftnGeneratePathToDestination" & " : START  ")

            strStatusDriving = intDrivingSequenceNumber & " : Finding Path to Destination "


            If boolDebugPath Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnGeneratePathToDestination: =================  START : tmcStartLocation " & tmcStartLocation.X & ", " & tmcStartLocation.Y)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnGeneratePathToDestination: =================  START : tmcDestination " & tmcDestination.X & ", " & tmcDestination.Y)
            End If

            'Clear the array that flags found path locations
            ReDim boolCostIsUsed(UShort.MaxValue)
            ' This must run before the destination is seeded, because it ReDims intPathArray and
            ' would wipe the &H1001 mark.
            subPathArrayInitialize()

            'Set initial conditions
            intCurrentLocationCost = &H1001 'When we hit this, we end the loop.

            'Fill the center of the destination circle with a reserved number
            intPathArray(tmcDestination.X, tmcDestination.Y) = intCurrentLocationCost 'When we get to this, the loop ends

            If Not ftnStuckInWall() Then


                dteTimeOut = Now.AddSeconds(5)
                ' Reached cells always hold at least &H1002, and unreached free cells never exceed
                ' &H400, so a start value of &H1000 or more means the flood has arrived. A start
                ' cell in the wall band (&HEFFF or &HFFFF) meets this test at once, so no flood
                ' step runs.
                Do While intPathArray(tmcStartLocation.X, tmcStartLocation.Y) < &H1000 And
                        DateTime.Compare(Now, dteTimeOut) < 0 And
                        boolStop = False And
                        Not boolShutDown
                    subUpdatePathStep(intCurrentLocationCost)
                Loop

                ' Once subUpdatePathStep climbs to UShort.MaxValue, no higher flagged cost is left
                ' to expand, so the start cannot be reached from the destination.
                If intCurrentLocationCost >= UShort.MaxValue Or DateTime.Compare(Now, dteTimeOut) >= 0 Then
                    strStatusDriving = intDrivingSequenceNumber & " : Invalid Destination. -"


                    If Not boolSlamMode Then subSpeak("play phrase 'ERROR! Will Robinson, ERROR!'")
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnGeneratePathToDestination: =================  ERROR:  Invalid Destination :  " & tmcDestination.X & ", " & tmcDestination.Y)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnGeneratePathToDestination: =================  intCurrentLocationCost / constMaxPathCost  " & intCurrentLocationCost & ", " & UShort.MaxValue)
                    boolStop = True
                    ftnGeneratePathToDestination = False

                Else
                    'Refine path
                    intLoopCounter = 0
                    ' Unreached free cells keep raw values of &H400 or less, which compare lower
                    ' than any reached cost. Up to 64 more cost levels are expanded so more cells
                    ' around the route hold real costs before ftnLowestValueNeighbor compares
                    ' them.
                    Do While intCurrentLocationCost < UShort.MaxValue And
                            intLoopCounter < 64 And
                            boolStop = False
                        intLoopCounter += 1
                        subUpdatePathStep(intCurrentLocationCost)
                    Loop

                    ftnGeneratePathToDestination = True
                End If
            Else
                ' In SLAM mode a stuck result only returns False and leaves the robot's driving
                ' state alone.
                If Not boolSlamMode Then

                    boolDrivingToDestination = False
                    boolStop = True
                    frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnGeneratePathToDestination :  FAILED - STUCK ", tmcDestination)
                    ftnBotStop(tbpBotPose, 0)
                End If
            End If

            strStatusDriving = intDrivingSequenceNumber

            If boolDebugPath Then frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnGeneratePathToDestination :  END " & ftnGeneratePathToDestination, tmcDestination)

        Catch Exception1 As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGeneratePathToDestination :  " & Exception1.ToString)
            frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " tmcStartLocation ", tmcStartLocation)
            frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " tmcDestination ", tmcDestination)
            ftnGeneratePathToDestination = False
        End Try
    End Function

    ''' <summary>
    ''' Seeds intPathArray with wall penalties. Only cells left at &amp;H400 or less can be reached
    ''' by the flood. Example: with intTotallySafeDistanceFromWallSquared_i2 = 400 and a cell at
    ''' distance squared 256, the start cost is CInt(Sqrt(144)) = 12, or 28 in grey space. Cells at
    ''' or beyond the safe distance start at 0.
    ''' </summary>
    Public Sub subPathArrayInitialize()

        Dim intXAxis, intYAxis As Integer
        Dim intDistSq As Integer

        ' Bounds are inclusive, so the array holds intMapWidth + 1 by intMapHeight + 1 cells.
        ReDim intPathArray(intMapWidth,
                           intMapHeight
                          )


        For intXAxis = 0 To intMapWidth
            For intYAxis = 0 To intMapHeight

                'find the distance from this point to a wall
                intDistSq = intDistanceFromWallSquaredArray_i2(intBestParticle, intXAxis, intYAxis)

                'Temporarily save the value to see if this location is in a wall
                If boolOccupiedCell(intBestParticle, intXAxis, intYAxis) Then
                    ' This value and the one below are both above &H400, so the flood never enters
                    ' these cells. The grey surcharge only pushes them higher.
                    intPathArray(intXAxis, intYAxis) = &HFFFF 'The robot cannot occupy the same space as an obstacle.

                ElseIf intDistSq < intBotRadiusSquared_i2 Then 'If the location is within the bot's radius of a wall...
                    intPathArray(intXAxis, intYAxis) = &HEFFF 'The starting cost is huge! This makes the robot run from the nearest wall to its safe zone.

                ElseIf intDistSq < intTotallySafeDistanceFromWallSquared_i2 Then 'the starting cost is the distance from the next to a totally safe distance from the wall
                    ' The penalty shrinks to 0 at the safe distance. A cell's finished cost adds
                    ' it to the flood cost, so the flood reaches near-wall cells later and the
                    ' path bends away from walls.
                    intPathArray(intXAxis, intYAxis) = CInt(Math.Sqrt(intTotallySafeDistanceFromWallSquared_i2 - intDistSq))

                End If

                'Make grey space more expensive
                If boolGreySpace(intXAxis, intYAxis) Then intPathArray(intXAxis, intYAxis) += &H10

            Next
        Next

    End Sub

    ''' <summary>
    ''' Acts only while the bot is stopped and its pose is inside the bot's radius of a wall or in
    ''' an occupied cell. It tries relocalizing, then a 6 unit nudge, then lost recovery. The result
    ''' is set only on the last branch; every other path returns False.
    ''' </summary>
    Public Function ftnStuckInWall() As Boolean

        Dim tmcTargetLocation As typeMapCoordinate
        Dim sngBearing As Single
        Dim sngRange As Single

        ftnStuckInWall = False
        'Localize if we are too close to an obstacle and not moving already
        '================================================================================


        If Not tmiMoveInfo.boolBotIsMoving And
           (intDistanceFromWallSquaredArray_i2(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < intBotRadiusSquared_i2 Or
            boolOccupiedCell(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y)) Then

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************ftnStuckInWall: near or in wall ********************************")
            ' Widening the uncertainty before ftnLocalizeTop lets the localizer search farther
            ' from the pose that is in the wall.
            tbpBotPose.LocationUncertainty.X += 10
            tbpBotPose.LocationUncertainty.Y += 10
            tbpBotPose.OrientationUncertainty += 90
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)

            'If we are STILL stuck, try to back up or move forward a little
            '=======================================================================================================
            If (intDistanceFromWallSquaredArray_i2(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < intBotRadiusSquared_i2 Or
                  boolOccupiedCell(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y)) Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " =================  ftnStuckInWall:  ERROR:  Robot is in wall!  ")
                'First try backing up
                tmcTargetLocation = ftnLocationFromEstimatedPose(tbpBotPose, -180, 6)
                ' Backing up is tried before driving forward. Each nudge target is tested only
                ' against the wall distance, not boolOccupiedCell.
                If intDistanceFromWallSquaredArray_i2(intBestParticle, tmcTargetLocation.X, tmcTargetLocation.Y) >= intBotRadiusSquared_i2 Then
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                Else
                    'then try moving forward
                    tmcTargetLocation = ftnLocationFromEstimatedPose(tbpBotPose, 0, 6)
                    If intDistanceFromWallSquaredArray_i2(intBestParticle, tmcTargetLocation.X, tmcTargetLocation.Y) >= intBotRadiusSquared_i2 Then
                        tbpBotPose = ftnBotFwdDistance(tbpBotPose, 6)
                    Else
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ================= ftnStuckInWall:  ERROR: STUCK in wall!  ")
                    End If
                End If

                ' The pose is localized again after the nudge, so the wall test below uses the
                ' corrected location.
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                If (intDistanceFromWallSquaredArray_i2(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < intBotRadiusSquared_i2 Or
                  boolOccupiedCell(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y)) Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ================= ftnStuckInWall:   ERROR:  Robot still in wall!")
                    tbpBotPose = ftnBotStop(tbpBotPose, 0)

                    tbpBotPose.LocationUncertainty.X += 16
                    tbpBotPose.LocationUncertainty.Y += 16
                    tbpBotPose.OrientationUncertainty += 45
                    tbpBotPose = ftnLostRecoveryTop(tbpBotPose)
                    ftnStuckInWall = intDistanceFromWallSquaredArray_i2(intBestParticle, tbpBotPose.Location.X, tbpBotPose.Location.Y) < intBotRadiusSquared_i2

                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Expands every cell holding exactly intCurrentLocationCost, then advances that cost, passed
    ''' ByRef, to the next flagged value.
    ''' </summary>
    Public Sub subUpdatePathStep(ByRef intCurrentLocationCost As Integer)
        Dim intNextLocationCost As Integer
        Dim xAxis, yAxis As Integer

        Dim dteTimeOut As DateTime
        'Increment NextLocationCost
        intNextLocationCost = intCurrentLocationCost + 1

        ' The outer ring is skipped so the x±1 and y±1 neighbor indices stay inside intPathArray.
        For xAxis = 1 To intMapWidth - 2
            For yAxis = 1 To intMapHeight - 2

                'For Each location in the array with value CurrentLocationCost, call subUpdateCellNeighbors.
                If (intPathArray(xAxis, yAxis) = intCurrentLocationCost) Then subUpdateCellNeighbors(xAxis, yAxis, intNextLocationCost)

            Next
        Next

        'Increment CurrentLocationCost
        intCurrentLocationCost += 1

        'Keep incrementing unitl we find a cost that is in the array
        'This prevents using a cost array item beyond our search radius. That's a pointless location.
        'Also, if the current cost is encapsulated by searched cost locations, then keep incrementing until it's not.
        'This is the hole in the doughnut method to avoid grey space.
        dteTimeOut = Now.AddMilliseconds(1000)
        ' Costs are sparse because each cell adds its wall penalty, so unflagged values are
        ' skipped. The climb stops at UShort.MaxValue, the last index of boolCostIsUsed, and the
        ' caller treats that value as failure.
        While boolCostIsUsed(intCurrentLocationCost) = False And
              intCurrentLocationCost < UShort.MaxValue And
              Not boolStop And
              DateTime.Compare(Now, dteTimeOut) < 0 And
              Not boolShutDown

            intCurrentLocationCost += 1
        End While

        If DateTime.Compare(Now, dteTimeOut) >= 0 Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subUpdatePathStep :  timeOut")
        End If

    End Sub

    ''' <summary>
    ''' Each cell is written at most once: after it is written its value is above &amp;H400, so it
    ''' is never refilled. Callers must keep intX and intY at least one cell inside the array.
    ''' </summary>
    Public Sub subUpdateCellNeighbors(ByRef intX As Integer, ByRef intY As Integer, ByVal intNextLocationCost As Integer)

        Dim xAxis, yAxis As Integer
        Dim intCurrentCellCost As Integer

        'We are looking at the cell at location X,Y.
        'We need to look at our four neighbors.
        ' ? 1 ?
        ' 1 X 1
        ' ? 1 ?

        'Do we need to reset the cell's neighbors?
        'No. Since we no longer queue items before adding them, we can just fill the ones that have not been filled.
        'We need to check if each have blank locations. Fill any found and update the boolean that tracks how many costs are allocated.
        xAxis = intX
        yAxis = intY - 1

        intCurrentCellCost = intPathArray(xAxis, yAxis)
        ' Only free, unreached cells qualify. The new value is the cell's penalty plus the step
        ' cost. Example: penalty 6 at step &H1002 gives &H1008, which is expanded when the current
        ' cost reaches &H1008.
        If intCurrentCellCost <= &H400 Then
            intCurrentCellCost += intNextLocationCost
            intPathArray(xAxis, yAxis) = intCurrentCellCost
            ' Flagging the total lets subUpdatePathStep stop at this cost later. The total must
            ' stay within UShort.MaxValue to index the array.
            boolCostIsUsed(intCurrentCellCost) = True
        End If

        yAxis = intY + 1
        intCurrentCellCost = intPathArray(xAxis, yAxis)
        If intCurrentCellCost <= &H400 Then
            intCurrentCellCost += intNextLocationCost
            intPathArray(xAxis, yAxis) = intCurrentCellCost
            boolCostIsUsed(intCurrentCellCost) = True
        End If

        yAxis = intY
        xAxis = intX - 1
        intCurrentCellCost = intPathArray(xAxis, yAxis)
        If intCurrentCellCost <= &H400 Then
            intCurrentCellCost += intNextLocationCost
            intPathArray(xAxis, yAxis) = intCurrentCellCost
            boolCostIsUsed(intCurrentCellCost) = True
        End If

        xAxis = intX + 1
        intCurrentCellCost = intPathArray(xAxis, yAxis)
        If intCurrentCellCost <= &H400 Then
            intCurrentCellCost += intNextLocationCost
            intPathArray(xAxis, yAxis) = intCurrentCellCost
            boolCostIsUsed(intCurrentCellCost) = True
        End If

        'Fill the diagonals
        intNextLocationCost += 1
        ' Step 2 visits only intX±1 and intY±1, the four corners. Diagonals cost one more than
        ' orthogonal steps.
        For xAxis = intX - 1 To intX + 1 Step 2
            For yAxis = intY - 1 To intY + 1 Step 2
                If intPathArray(xAxis, yAxis) <= &H400 Then
                    intPathArray(xAxis, yAxis) += intNextLocationCost
                    boolCostIsUsed(intPathArray(xAxis, yAxis)) = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Scans the 3x3 block including the current cell. Returns the current location when no
    ''' neighbor is strictly lower, for example at the destination. The location must be at least
    ''' one cell from the array edge.
    ''' </summary>
    Public Function ftnLowestValueNeighbor(ByRef tmcCurrentLocation As typeMapCoordinate) As typeMapCoordinate
        ftnLowestValueNeighbor = tmcCurrentLocation
        Dim intNeighborCost As Integer
        Dim intLowestCost As Integer = intPathArray(tmcCurrentLocation.X, tmcCurrentLocation.Y)
        For intNeighborX = tmcCurrentLocation.X - 1 To tmcCurrentLocation.X + 1
            For intNeighborY = tmcCurrentLocation.Y - 1 To tmcCurrentLocation.Y + 1
                intNeighborCost = intPathArray(intNeighborX, intNeighborY)
                ' A strict comparison keeps the first lowest found, scanning x outer and y inner,
                ' so ties never move the result.
                If intNeighborCost < intLowestCost Then
                    ftnLowestValueNeighbor.X = intNeighborX
                    ftnLowestValueNeighbor.Y = intNeighborY
                    intLowestCost = intNeighborCost
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' While moving, only the curve target is used. While stopped, both candidates are built and
    ''' the one on the cheaper cell wins.
    ''' </summary>
    Public Function ftnFindTargetPose(ByRef tbpEstimatedPose As typeBotPose,
                                      ByRef tmcDestination As typeMapCoordinate
                                      ) As typeBotPose

        Dim tbpTargetPoseTurnAndFwd As typeBotPose
        Dim tbpTargetPoseCurve As typeBotPose

        If boolDebugPath Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFindTargetPose :  START")

        'Call ftnFindTargetPoseTurnAndFwd to find the lowest cost vector

        If tmiMoveInfo.boolBotIsMoving Then
            tbpTargetPoseTurnAndFwd = tbpEstimatedPose
        Else
            tbpTargetPoseTurnAndFwd = ftnFindTargetPoseTurnAndFwd(tbpEstimatedPose, tmcDestination)
        End If

        tbpTargetPoseCurve = ftnFindTargetPoseCurve(tbpEstimatedPose, tmcDestination)

        'Choose the best path.

        If tmiMoveInfo.boolBotIsMoving Then
            ftnFindTargetPose = tbpTargetPoseCurve
        ElseIf intPathArray(tbpTargetPoseCurve.Location.X, tbpTargetPoseCurve.Location.Y) < intPathArray(tbpTargetPoseTurnAndFwd.Location.X, tbpTargetPoseTurnAndFwd.Location.Y) Then
            ftnFindTargetPose = tbpTargetPoseCurve
        Else
            ftnFindTargetPose = tbpTargetPoseTurnAndFwd
        End If

        If boolDebugPath Or boolDebugDR Then
            Dim sngRadius As Single
            Dim boolClockwise As Boolean
            Dim tmcCenterOfRotation As typeMapCoordinate
            Dim sngArcLength As Single
            Dim sngCentralAngle As Single

            frmDebug.subWriteLogs(vbNewLine & vbNewLine & ftnElapsedTimeS() & " ======================= ftnFindTargetPose ==============================================")
            frmDebug.subWriteShortPose(" ftnFindTargetPose: tbpEstimatedPose ", tbpEstimatedPose)
            frmDebug.subWriteCoordinate(" ftnFindTargetPose: tmcDestination ", tmcDestination)
            frmDebug.subWriteShortPose(" ftnFindTargetPose: tbpTargetPoseTurnAndFwd ", tbpTargetPoseTurnAndFwd)

            frmDebug.subWriteShortPose(" ftnFindTargetPose:  tbpTargetPoseCurve", tbpTargetPoseCurve)

            subDeriveCurveVariables(tbpEstimatedPose, tbpTargetPoseCurve, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength)
            frmDebug.subWriteLogs(" ftnFindTargetPose: Curve Degrees per inch " & Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation - tbpTargetPoseCurve.Orientation)) / sngArcLength)

            frmDebug.subWriteShortPose(" ftnFindTargetPose : ftnFindTargetPose = ", ftnFindTargetPose)
        End If
    End Function

    ''' <summary>
    ''' tbpEstimatedPose is ByVal, so changing its Orientation inside the loop does not reach the
    ''' caller.
    ''' </summary>
    Public Function ftnFindTargetPoseTurnAndFwd(ByVal tbpEstimatedPose As typeBotPose,
                                                ByRef tmcDestination As typeMapCoordinate
                                                ) As typeBotPose

        Dim tbpTargetPose As typeBotPose
        Dim tbpTargetPosePreviousLoop As typeBotPose = tbpEstimatedPose
        Dim dteTimeOut As DateTime

        If boolDebugPath Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---------------------- ftnFindTargetPoseTurnAndFwd : START  ")

        tbpTargetPose = tbpEstimatedPose
        dteTimeOut = Now.AddMilliseconds(150)
        Do
            tbpTargetPosePreviousLoop = tbpTargetPose
            tbpTargetPose.Location = ftnLowestValueNeighbor(tbpTargetPose.Location)
            ' The bearing is always measured from the original start, so each pass tests a
            ' straight drive to a cell one step farther down the costs.
            tbpTargetPose.Orientation = ftnP1ToP2Angle(tbpEstimatedPose.Location, tbpTargetPose.Location)
            tbpEstimatedPose.Orientation = tbpTargetPose.Orientation

        Loop Until boolStop Or DateTime.Compare(Now, dteTimeOut) > 0 Or Not ftnFwdSafePath(tbpEstimatedPose, tbpTargetPose.Location) Or (tbpTargetPose.Location.X = tmcDestination.X And tbpTargetPose.Location.Y = tmcDestination.Y)
        If tbpTargetPose.Location.X = tmcDestination.X And tbpTargetPose.Location.Y = tmcDestination.Y AndAlso ftnFwdSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then tbpTargetPosePreviousLoop = tbpTargetPose


        If DateTime.Compare(Now, dteTimeOut) > 0 Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  +=+=+=+=+=+=+=+=+=+=  ftnFindTargetPoseTurnAndFwd :  WARNING - Loop time out")
            tbpTargetPosePreviousLoop = tbpEstimatedPose
            subWait_ms(15)
        End If

        ' The pose from the pass before the exit is returned unless the destination passed, so a target that failed
        ' ftnFwdSafePath is never returned. On timeout the start pose is returned, which means no
        ' move.
        Return tbpTargetPosePreviousLoop

    End Function

    ''' <summary>
    ''' Walks down the costs and keeps the farthest cell that passes ftnCurveSafePath. It gives up
    ''' after more than 30 failing steps in a row, after 50 ms, or at the destination.
    ''' </summary>
    Public Function ftnFindTargetPoseCurve(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcDestination As typeMapCoordinate) As typeBotPose

        ftnFindTargetPoseCurve = tbpEstimatedPose
        If boolDebugPath Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---------------------- ftnFindTargetPoseCurve : START  ")

        'Don't curve in follow mode
        If Not boolFollowMode = True Or True Then ' I turned off this condition. I do want it to curve in follow mode or it jerks too much.

            'Try a 100% Curved path
            Dim tmcTargetLocation As typeMapCoordinate
            Dim sngCurveDegreesPerStep As Single
            Dim sngLatestImprovement As Single

            tmcTargetLocation = tbpEstimatedPose.Location
            ' The first candidate is already four cells down, so very short curves are never
            ' tried.
            tmcTargetLocation = ftnLowestValueNeighbor(tmcTargetLocation)
            tmcTargetLocation = ftnLowestValueNeighbor(tmcTargetLocation)
            tmcTargetLocation = ftnLowestValueNeighbor(tmcTargetLocation)
            tmcTargetLocation = ftnLowestValueNeighbor(tmcTargetLocation)
            sngLatestImprovement = 0

            If ftnCurveSafePath(tbpEstimatedPose, tmcTargetLocation) Then ftnFindTargetPoseCurve.Location = tmcTargetLocation

            Dim dteTimeout As DateTime = Now.AddMilliseconds(50)
            Do
                tmcTargetLocation = ftnLowestValueNeighbor(tmcTargetLocation)
                tmcTargetLocation = ftnLowestValueNeighbor(tmcTargetLocation)
                If ftnCurveSafePath(tbpEstimatedPose, tmcTargetLocation) Then
                    sngLatestImprovement = 0
                    ftnFindTargetPoseCurve.Location = tmcTargetLocation
                Else
                    ' This counts failing checks since the last accepted cell, not an amount of
                    ' improvement.
                    sngLatestImprovement += 1
                End If
            Loop Until boolStop Or DateTime.Compare(Now, dteTimeout) > 0 Or sngLatestImprovement > 30 Or (tmcTargetLocation.X = tmcDestination.X And tmcTargetLocation.Y = tmcDestination.Y)

            If DateTime.Compare(Now, dteTimeout) > 0 Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  +=+=+=+=+=+=+=+=+=+=  ftnFindTargetPoseCurve :  WARNING - Loop time out")
                ftnFindTargetPoseCurve = tbpEstimatedPose
                subWait_ms(15)
            End If
        End If

        'Verify the location on the curve.
        Dim sngMaxRangeMM As Single = 99999
        Dim boolAheadOnly As Boolean = False

        ' The chosen location is passed through ftnCurve_DR with an effectively unlimited range
        ' (99999) and ahead-only turned off.
        ftnFindTargetPoseCurve = ftnCurve_DR(tbpEstimatedPose, sngMaxRangeMM, ftnFindTargetPoseCurve, boolAheadOnly)

        If boolDebugPath Or boolDebugDR Then
            frmDebug.subWriteLogs(vbNewLine & " ===================================  ftnFindTargetPoseCurve End ============================")
            frmDebug.subWriteLogs(": : ftnFindTargetPoseCurve: tbpEstimatedPose= " & tbpEstimatedPose.Location.X & ", " & tbpEstimatedPose.Location.Y & "  at " & tbpEstimatedPose.Orientation)
            frmDebug.subWriteLogs(": : ftnFindTargetPoseCurve: tmcDestination= " & tmcDestination.X & ", " & tmcDestination.Y)
            frmDebug.subWriteLogs(": : ftnFindTargetPoseCurve = " & ftnFindTargetPoseCurve.Location.X & ", " & ftnFindTargetPoseCurve.Location.Y & "  at " & ftnFindTargetPoseCurve.Orientation)
            Dim sngRadius As Single
            Dim sngCentralAngle As Single
            Dim sngArcLength As Single
            Dim tmcCenterOfRotation As typeMapCoordinate
            Dim boolClockwise As Boolean

            subDeriveCurveVariables(tbpEstimatedPose, ftnFindTargetPoseCurve, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength)

            frmDebug.subWriteLogs(": : sngRadius / sngCentralAngle / sngArcLength = " & sngRadius & ", " & sngCentralAngle & " ,  " & sngArcLength)
            frmDebug.subWriteLogs(": : tmcCenterOfRotation = " & tmcCenterOfRotation.X & ", " & tmcCenterOfRotation.Y)
            frmDebug.subWriteLogs(": : boolClockwise = " & boolClockwise)

        End If
    End Function

    ''' <summary>
    ''' A moving bot only curves or halts; FWD and TURN are picked only while stopped.
    ''' </summary>
    Public Function ftnTypeOfMove(ByRef tbpEstimatedPose As typeBotPose,
                               ByRef tbpTargetPose As typeBotPose
                               ) As TypeOfMove
        ftnTypeOfMove = TypeOfMove.FWD

        'Check if the vector is safe. This could be due to a new obstacle

        If tmiMoveInfo.boolBotIsMoving Then

            'Don't halt. If the Fwd path is unsafe check the curve
            If ftnCurveSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then
                ftnTypeOfMove = TypeOfMove.CURVE
            Else
                ftnTypeOfMove = TypeOfMove.HALT
            End If

            Exit Function
        End If

        'Check if we are clear to move forward.
        If ftnFwdSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then
            ftnTypeOfMove = TypeOfMove.FWD
            Exit Function

        End If

        'Try curving. If newly localized, avoid rewulting in an auto recovery from LOST
        If Not boolFollowMode And ftnCurveSafePath(tbpEstimatedPose, tbpTargetPose.Location) Then
            ftnTypeOfMove = TypeOfMove.CURVE
            Exit Function
        End If

        'At this point, we cannot move forward or curve, so turn.
        Dim sngTurnAngle As Single = ftnTurnAngle(tbpEstimatedPose, tbpTargetPose.Location)

        'One degree is close enough to turn, but only if the bot is not last seen traveling a long distance
        If (Math.Abs(sngTurnAngle) > 1 And Not boolVectorSelected) Or Math.Abs(sngTurnAngle) > 2.5 Then
            ' Reached when the turn angle exceeds 2.5 degrees, or exceeds 1 degree while
            ' boolVectorSelected is False. Example: a 2 degree error turns only in the second
            ' case.
            ftnTypeOfMove = TypeOfMove.TURN

            Exit Function
        End If


        'Current vector is best, so don't move
        ftnTypeOfMove = TypeOfMove.HALT
    End Function

    ''' <summary>
    ''' Angles below 2.5 degrees never require a turn. A target at the bot's own cell always does.
    ''' Otherwise a turn is needed when the target lies more than 3 units off the current heading,
    ''' or the angle exceeds 10 degrees.
    ''' </summary>
    Public Function ftnTargetRequiresTurn(ByRef tbpEstimatedPose As typeBotPose,
                               ByRef tmcTargetLocation As typeMapCoordinate
                               ) As Boolean
        ftnTargetRequiresTurn = True
        Dim sngTurnAngle As Single
        Dim tbpTargetPose As typeBotPose

        tbpTargetPose = tbpEstimatedPose
        tbpTargetPose.Location = tmcTargetLocation

        sngTurnAngle = Math.Abs(ftnTurnAngleV2(tbpEstimatedPose, tbpTargetPose))

        'One degree is close enough to turn, but only if the bot is not last seen traveling a long distance
        If (sngTurnAngle < 1 And Not boolVectorSelected) Or sngTurnAngle < 2.5 Then
            Return False
        ElseIf tbpEstimatedPose.Location.X = tmcTargetLocation.X And tbpEstimatedPose.Location.Y = tmcTargetLocation.Y Then
            Return True
        ElseIf CSng(ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tmcTargetLocation) * Math.Abs(Math.Sin(sngTurnAngle * 0.017453))) > 3 Then
            Return True
        ElseIf sngTurnAngle > 10 Then
            Return True
        Else
            Return False
        End If

    End Function
#Region "Safe Path Verification"
    ''' <summary>
    ''' Forward is safe only if no turn is needed and every cell on the straight line up to and
    ''' including the target passes ftnSafeLocationForMove.
    ''' </summary>
    Public Function ftnFwdSafePath(ByRef tbpEstimatedPose As typeBotPose,
                                   ByRef tmcTargetLocation As typeMapCoordinate) As Boolean
        If boolDebugPath Then
            frmDebug.subWriteLogs(vbNewLine & ">>>ftnFwdSafePath : tbpEstimatedPose= " & tbpEstimatedPose.Location.X & ", " & tbpEstimatedPose.Location.Y & " at " & tbpEstimatedPose.Orientation)
            frmDebug.subWriteLogs(">>>ftnFwdSafePath : tmcTargetLocation= " & tmcTargetLocation.X & ", " & tmcTargetLocation.Y)
        End If
        ftnFwdSafePath = True
        Dim xGrid As Integer
        Dim yGrid As Integer

        'The bot will not drive Fwd if it needs to turn
        If ftnTargetRequiresTurn(tbpEstimatedPose, tmcTargetLocation) Then
            Return False
        End If

        Dim intXDimension As Integer
        Dim intYDimension As Integer
        Dim sngDistance As Single
        Dim tmcCheckLocation As typeMapCoordinate
        Dim intLoopCounter As Integer

        intXDimension = tbpEstimatedPose.Location.X - tmcTargetLocation.X
        intYDimension = tbpEstimatedPose.Location.Y - tmcTargetLocation.Y

        sngDistance = CSng(Math.Sqrt(intXDimension * intXDimension + intYDimension * intYDimension))

        ' Targets within 2 units skip the per-cell check.
        If sngDistance <= 2 Then Return ftnFwdSafePath 'If the target cell is really close then this has to be safe

        ' Iterate through the orthogonal and diagonal locations starting near the current locatoin. Stop at the destination.

        tmcCheckLocation = ftnFirstPointOnLine(tbpEstimatedPose.Location, tmcTargetLocation)
        xGrid = tmcCheckLocation.X
        yGrid = tmcCheckLocation.Y

        Dim dteTimeOut As DateTime = Now.AddMilliseconds(1000)
        Do
            ' This is a Bresenham error step: a move in x subtracts dy and a move in y adds dx, so
            ' a diagonal step can move both axes at once.
            e2 = 2 * Err

            If e2 > -dy Then
                Err -= dy
                xGrid += sx

            End If
            If e2 < dx Then
                Err += dx
                yGrid += sy
            End If

            intLoopCounter += 1
            ' The step count stands in for distance from the start, so a diagonal step counts as
            ' 1.
            ftnFwdSafePath = ftnSafeLocationForMove(tbpEstimatedPose, xGrid, yGrid, intLoopCounter)
        Loop Until boolStop Or xGrid = tmcTargetLocation.X And yGrid = tmcTargetLocation.Y Or Not ftnFwdSafePath Or DateTime.Compare(Now, dteTimeOut) > 0


        If DateTime.Compare(Now, dteTimeOut) > 0 Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---------------------- ftnFwdSafePath : timeOut  ")
        End If

    End Function

    ''' <summary>
    ''' Curving is allowed only for ER1 and GBot and never in follow mode. The target must also be
    ''' more than 4 units away, within 90 degrees of the heading, on a radius wider than half the
    ''' wheel separation plus 12, and on an arc shorter than both twice the straight distance and
    ''' sngMaxTravel_i.
    ''' </summary>
    Public Function ftnCurveSafePath(ByRef tbpEstimatedPose As typeBotPose,
                               ByRef tmcTargetLocation As typeMapCoordinate) As Boolean
        ftnCurveSafePath = False
        'Only ER1 and GBot can curve. Create does them incorrectly.
        If Not (boolER1Selected Or boolGBotSelected) Then Exit Function

        'Don't curve in follow mode
        If boolFollowMode Then Exit Function

        Dim sngDestinationDiracticCircleX As Single 'Position ahead in pixels
        Dim sngDestinationDiracticcircleY As Single 'Position left is positive, right is negative.
        Dim sngDistance As Single
        Dim intAngleToTarget As Integer

        Dim sngRadius As Single
        Dim sngCentralAngle As Single
        Dim sngArcLength As Single
        Dim tmcCenterOfRotation As typeMapCoordinate
        Dim boolClockwise As Boolean
        Dim msgString As String
        '======================  Part 2 ================================
        'Curve Avoidance
        'Try a 100% Curved path


        'First test difference between target and current pose.
        sngDestinationDiracticCircleX = tbpEstimatedPose.Location.X - tmcTargetLocation.X
        sngDestinationDiracticcircleY = tbpEstimatedPose.Location.Y - tmcTargetLocation.Y
        sngDistance = CSng((sngDestinationDiracticCircleX * sngDestinationDiracticCircleX + sngDestinationDiracticcircleY * sngDestinationDiracticcircleY) ^ 0.5)

        'Direction of angle is positive to the left. Negative to the right. in degrees between -180 and 180
        intAngleToTarget = CInt(Math.Abs(ftnTurnAngle(tbpEstimatedPose, tmcTargetLocation)))


        'Tighten up on angle. Only 90 degrees is allowed
        If sngDistance <= 4 Then Exit Function
        ' Example: a target 20 units away needs an arc under 40 to pass the check below.
        If intAngleToTarget > 90 Then Exit Function

        subDeriveCurveVariables(tbpEstimatedPose, ftnConvertToPose(tmcTargetLocation, 0), sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength)

        If sngRadius <= sngBotHalfWheelSeparation_i + 12 Then Exit Function
        If sngArcLength >= sngDistance * 2 Then Exit Function

        If boolDebugPath Then
            msgString = vbNewLine & "============ ftnCurveSafePath ======="
            frmDebug.subWriteLogs(msgString)

            msgString = ": :     ftnCurveSafePath:  tbpEstimatedPose= " & tbpEstimatedPose.Location.X & ", " & tbpEstimatedPose.Location.Y & "  at " & tbpEstimatedPose.Orientation
            frmDebug.subWriteLogs(msgString)

            msgString = ": :     ftnCurveSafePath:  tmcTargetLocation"
            frmDebug.subWriteCoordinate(msgString, tmcTargetLocation)
            msgString = ": :     ftnCurveSafePath:  sngArcLength_i= " & sngArcLength
            frmDebug.subWriteLogs(msgString)
        End If

        'Do not go more than allowed
        If sngArcLength >= sngMaxTravel_i Then Exit Function


        'Choose to do the full curve. The subroutine that does the move will check if obstables are in the way.

        'Find the locations around the edge of the circle and see if they are all safe for the bot center.

        'Check for obstacles

        Dim tmcCheckLocation As typeMapCoordinate
        Dim sngArcDistance As Single
        Dim dteTimeOut As DateTime = Now.AddMilliseconds(1000)
        sngArcDistance = 0
        Do
            ' Samples every 4 units along the arc. The last sample is clamped to sngArcLength, so
            ' the arc's end point is always checked.
            sngArcDistance = Math.Min(sngArcDistance + 4, sngArcLength)
            tmcCheckLocation = ftnCurveLocationDR(tbpEstimatedPose, sngArcDistance, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength)
            ftnCurveSafePath = ftnSafeLocationForMove(tbpEstimatedPose, tmcCheckLocation.X, tmcCheckLocation.Y, sngArcDistance)
        Loop Until boolStop Or sngArcDistance >= sngArcLength Or Not ftnCurveSafePath Or DateTime.Compare(Now, dteTimeOut) > 0


        If DateTime.Compare(Now, dteTimeOut) > 0 Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---------------------- ftnCurveSafePath : timeOut  ")
        End If

    End Function

    ''' <summary>
    ''' Returns False for no-go cells. Cells at or beyond the totally safe distance pass. Nearer
    ''' cells pass only under the moving or stopped rules below.
    ''' </summary>
    Public Function ftnSafeLocationForMove(ByRef tbpStartPose As typeBotPose,
                                           ByRef intCheckLocationX As Integer,
                                           ByRef intCheckLocationY As Integer,
                                           ByRef sngDistanceFromStart As Single
                                           ) As Boolean

        'Check for a positive return value from both of these.

        'Is the path darker than the minimum gap threshold?
        ftnSafeLocationForMove = Not boolNoGo(intCheckLocationX, intCheckLocationY)

        If ftnSafeLocationForMove Then

            'If so, see if its further away than the bot's radius

            'Is this cell farther from the wall than the bot's radius?
            Dim intDistanceSquared As Integer
            intDistanceSquared = intDistanceFromWallSquaredArray_i2(intBestParticle, intCheckLocationX, intCheckLocationY)
            If intDistanceSquared < intTotallySafeDistanceFromWallSquared_i2 Then

                ' While moving, a cell passes if it is at least the safe distance from a wall. It
                ' can also pass at the minimum distance, but only when speed is under 75% of
                ' maximum and the pose uncertainty factor is at most 288 (12 x 24).
                If tmiMoveInfo.boolBotIsMoving Then
                    'if moving, then the distance must be farther than the slow down threshold or the robot must be going at the MinVelocity which is really slow
                    ftnSafeLocationForMove = (intDistanceSquared >= intSafeDistanceFromWallSquared_i2 Or
                                              (sngBotLinearVelocity_cmps < sngBotLinearVelocityMax_cmps * 0.75 And
                                              ftnPoseUncertaintyFactor(tbpBotPose) <= 12 * 24 And
                                              intDistanceSquared >= intMinDistanceFromWallSquared_i2)
                                              )
                Else
                    'if stopped then it's safe if the current estimated pose is farther from the wall than the target
                    If sngDistanceFromStart < 1.5 * sngBotDiameter_i Then
                        ' While stopped, within 1.5 bot diameters of the start a near-wall cell
                        ' must be no closer to a wall than the start cell. Beyond that distance
                        ' every near-wall cell fails.
                        ftnSafeLocationForMove = (intDistanceSquared >= intDistanceFromWallSquaredArray_i2(intBestParticle, tbpStartPose.Location.X, tbpStartPose.Location.Y))
                    Else
                        ftnSafeLocationForMove = False
                    End If
                End If
            End If

        End If

    End Function
#End Region

End Module
