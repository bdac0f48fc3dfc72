' Runs a 32-particle Rao-Blackwellized particle filter for SLAM, where each particle carries its
' own pose, pose error and occupancy-odds map. subInitParticles seeds particle 0 from the current
' map and clones it to the other particles. ftnLocalizeRBPF_Top then runs each cycle in this
' order: subGenerateProposal moves every particle's start pose by the commanded motion plus noise,
' subLocalizeParticles refines each pose against the scan and folds the scan into that particle's
' map, and ftnBestParticle picks the map to display. Distance-from-wall arrays are rebuilt for the
' next cycle, and subPruneBadMaps overwrites the worst particle with the best. The per-particle
' arrays have 33 slots, but only indices 0 to 31 are used.
Option Explicit On
Imports Anki.Vector
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Net.Http
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports Emgu.CV.CvEnum
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Convert
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Public Module modLocalizeRBPF
    ''' <summary>
    ''' Each particle's proposal is built from this start pose, so a proposal measures motion since
    ''' the last subUpdateStartPose or reinitialisation.
    ''' </summary>
    Dim tbpParticleStartPose(32) As typeBotPose                                 ' tbpBotPose at start of movement
    Dim tbpParticleProposalPose(32) As typeBotPose                              ' Position after movement according to movement commands
    ''' <summary>
    ''' One grid is shared by all particles and cleared before each particle's scan, so a cell gets
    ''' at most one empty update per scan.
    ''' </summary>
    Dim boolCellUpdated(intMapWidth, intMapHeight) As Boolean                   ' Flag that this Cell has been updated
    ''' <summary>
    ''' Exponential moving average of sngPoseError, with 3/4 weight on the old value; it ranks
    ''' particles and decides pruning.
    ''' </summary>
    Dim sngPoseErrorAvg(32) As Single                                           ' Average Error in estimate of Pose
    Public Sub subInitParticles(tbpEstimatedPose As typeBotPose)
        ' This routine initializes the Particle Filters before a SLAM run
        Dim intParticleNumber As Integer
        Try
            ' Outside SLAM mode the particle arrays are left untouched.
            If boolSlamMode = False Then Exit Sub
            If boolDebugRBPF Then frmDebug.subWriteLogs("//  subInitParticles  //")

            ' Gives the URG laser 200 ms to produce a valid scan when it was off or its beams were
            ' forced to maximum.
            If (boolBeamsSetToMax Or boolUrgLaserOn = False) And boolURGConnected Then subWait_ms(200)
            Call ftnBotStop(tbpEstimatedPose, intPowerStopped)

            frmSlam.updnMapSelect.Maximum = 31
            frmSlam.updnMapSelect.Refresh()

            ' ReDim clears all per-particle state, so any previous run's maps and poses are
            ' discarded.
            ReDim boolOccupiedCell(32, intMapWidth, intMapHeight)
            ReDim boolCellUpdated(intMapWidth, intMapHeight)
            ReDim tbpParticleStartPose(32)                                      ' tbpBotPose at start of movement
            ReDim sngPoseError(32)
            ReDim sngPoseErrorAvg(32)
            ReDim tbpParticleProposalPose(32)
            ReDim tbpParticlePose(32)                                           ' The SLAM estimated Pose for each particle
            Call subConvertMapToArrays(0)                                          ' Create IntArray for Particle 0
            Call subConvertOccupencyOddsToMap(0)
            Call subGenerateDistanceFromWallSquaredArray(0)                     ' used to weight particle poses
            tbpParticlePose(0) = tbpEstimatedPose
            tbpParticleStartPose(0) = tbpEstimatedPose
            tbpParticleProposalPose(0) = tbpEstimatedPose
            ' An error of 0.7 × sngLowError is below sngLowError whenever sngLowError is positive,
            ' so particle 0 passes the low-error gate that allows scans to be written into its
            ' map.
            sngPoseError(0) = sngLowError * 0.7
            sngPoseErrorAvg(0) = sngLowError * 0.7
            ' Every particle starts as an exact copy of particle 0, including its map and distance
            ' array.
            For intParticleNumber = 1 To 31
                Call subCopyParticle(0, intParticleNumber)
            Next
            intBestParticle = 0
            ' While the bot is stationary the proposal adds random noise, which spreads the
            ' identical copies over nearby poses before each one maps the scan.
            Call subGenerateProposal()
            For intParticleNumber = 0 To 31
                tbpParticlePose(intParticleNumber) = tbpParticleProposalPose(intParticleNumber)
                tbpParticleStartPose(intParticleNumber) = tbpParticleProposalPose(intParticleNumber)
                Call subConvertScanToMapOccupencyOdds(intParticleNumber)
            Next
            ' Three localization passes let the particles settle against the fresh scan. The
            ' passed booleans and error are literals, so their ByRef results are discarded.
            Call ftnLocalizeRBPF_Top(tbpEstimatedPose, True, 0)
            Call ftnLocalizeRBPF_Top(tbpEstimatedPose, True, 0)
            Call ftnLocalizeRBPF_Top(tbpEstimatedPose, True, 0)
            Call subRecalculateVariables()
        Catch ex As Exception
            ' The catch logs the particle index being processed when the failure happened.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subInitParticles :  " & ex.ToString)
            frmDebug.subWriteLogs("     intParticleNumber = " & intParticleNumber)
            frmDebug.subWriteLogs("     tbpParticlePose(intParticleNumber).Location = " & tbpParticlePose(intParticleNumber).Location.X & ", " & tbpParticlePose(intParticleNumber).Location.Y)
        End Try

    End Sub
    Public Function ftnLocalizeRBPF_Top(tbpEstimatedPose As typeBotPose, ByRef boolGoodLocalization As Boolean, ByRef sngError As Single) As typeBotPose
        ' Does the Rao-Blackwellized Particle Filter
        Try
            If boolDebugSlam Or boolDebugRBPF Then
                frmDebug.subWriteLogs(" ")
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ============= ftnLocalizeRBPF_Top:  START ===============================")
                subDebugTmi()
            End If

            ' Waits at most 4 seconds for a move command, a manual command or another localization
            ' to finish, so the scan and move info are not read mid-change. After the timeout it
            ' proceeds anyway.
            Dim dtEnd As DateTime = Now.AddSeconds(4)
            While (tmiMoveInfo.boolMoveCommandInProgress Or frmSlam.boolManualCommand Or boolLocalizationInProgress) And Now < dtEnd And Not boolShutDown
                subWait_ms(15)
            End While
            ' This flag also makes any other caller of this function wait in the loop above.
            boolLocalizationInProgress = True

            Call subGenerateProposal()                                          ' Estimates the movement
            Call subLocalizeParticles()                                         ' Determines Pose using Scan
            intBestParticle = ftnBestParticle()
            Call subConvertOccupencyOddsToMap(intBestParticle)
            ' Localization counts as good only when the best particle's latest error is below
            ' sngLowError and its running average is below sngOkError.
            boolGoodLocalization = sngPoseError(intBestParticle) < sngLowError And sngPoseErrorAvg(intBestParticle) < sngOkError
            ' On bad localization the caller's own estimate is returned unchanged, so a poor scan
            ' match never moves the reported pose.
            ftnLocalizeRBPF_Top = If(boolGoodLocalization, tbpParticlePose(intBestParticle), tbpEstimatedPose)

            ' Distance arrays are rebuilt from each particle's updated map. ftnBestParticle and
            ' the scan weighting read them next cycle.
            Call subInitializeDistanceFromWallSquaredArray()                    ' Resets for next Scan
            For intParticleNumber = 0 To 31
                Call subGenerateDistanceFromWallSquaredArray(intParticleNumber)    ' Map to use smallest Loc Error
            Next

            ' Pruning happens after intBestParticle is set, because it copies from that particle.
            Call subPruneBadMaps()

            If boolDebugSlam Then
                frmDebug.subWritePose(ftnElapsedTimeS() & " tbpEstimatedPose    ", tbpEstimatedPose)
                frmDebug.subWritePose(ftnElapsedTimeS() & " tbpBotPose          ", tbpBotPose)
                frmDebug.subWritePose(ftnElapsedTimeS() & " ftnLocalizeRBPF_Top ", ftnLocalizeRBPF_Top)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeRBPF_Top:   Best tbpParticlePose " & intBestParticle & " : boolGoodLocalization = " & boolGoodLocalization & ": Moving = " & tmiMoveInfo.boolBotIsMoving & " : Error =  " & sngPoseError(intBestParticle).ToString & " / Avg Error = " & sngPoseErrorAvg(intBestParticle).ToString)
            End If
            If boolDebugRBPF And Not tmiMoveInfo.boolBotIsMoving Then
                For intParticleNumber = 0 To 31
                    frmDebug.subWriteShortPose("ftnLocalizeRBPF_Top: " & intParticleNumber & ": " & FormatNumber(sngPoseError(intParticleNumber), 2) & " / " & FormatNumber(sngPoseErrorAvg(intParticleNumber), 2) & ":  tbpParticlePose ", tbpParticlePose(intParticleNumber))
                Next
                frmDebug.subWritePose(ftnElapsedTimeS() & " ftnLocalizeRBPF_Top:   Best tbpParticlePose " & intBestParticle & " : boolGoodLocalization = " & boolGoodLocalization & ": Moving = " & tmiMoveInfo.boolBotIsMoving & " : Error =  " & sngPoseError(intBestParticle).ToString & " / Avg Error = " & sngPoseErrorAvg(intBestParticle).ToString, ftnLocalizeRBPF_Top)
            End If
            ' The flag is cleared on both the normal and the exception path, so a failure cannot
            ' leave later calls waiting the full 4 seconds.
            boolLocalizationInProgress = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLocalizeRBPF_Top :  " & ex.ToString)
            boolLocalizationInProgress = False
        End Try

    End Function
    Public Sub subUpdateStartPose()
        ' Copies elements 0 to 31 only. Calling this after localization makes the next proposal
        ' measure motion from the current refined poses.
        Array.Copy(tbpParticlePose, tbpParticleStartPose, 32)
    End Sub
    ''' <summary>
    ''' Turns, straight moves and curves are dead-reckoned from each particle's own start pose, so
    ''' the particles keep their relative offsets. Any other move type copies the current poses
    ''' unchanged.
    ''' </summary>
    Public Sub subGenerateProposal()
        ' Moves the particles based on the move info
        Dim tmiMoveInfo As typeMoveInfo
        Dim sngDistanceTravelled As Single
        Dim sngAngle As Single
        Dim intDistance_i As Integer
        Dim intX_i As Integer
        Dim intY_i As Integer

        tmiMoveInfo = ftnGetMoveInfo()
        Select Case tmiMoveInfo.tomTypeOfMove
            Case TypeOfMove.TURN
                sngAngle = ftnAngleTravelled(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, ftnElapsedTimeS(), tmiMoveInfo.boolCourseCorrection)
                For intParticleNumber = 0 To 31
                    tbpParticleProposalPose(intParticleNumber) = ftnTurnDR(tbpParticleStartPose(intParticleNumber), sngAngle, True)
                Next
            Case TypeOfMove.FWD
                sngDistanceTravelled = ftnDistanceTravelled_i(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, ftnElapsedTimeS(), tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.boolCourseCorrection)
                For intParticleNumber = 0 To 31
                    tbpParticleProposalPose(intParticleNumber) = ftnFwdDR(tbpParticleStartPose(intParticleNumber), sngDistanceTravelled, True)
                Next
            Case TypeOfMove.CURVE
                sngDistanceTravelled = ftnDistanceTravelled_i(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, ftnElapsedTimeS(), tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.boolCourseCorrection)
                Dim tbpCurvePose As typeBotPose
                ' For curves, intDistance_i holds the target-minus-start X change and intX_i holds
                ' the Y change. Each particle's curve target is its start pose shifted by that
                ' delta.
                intDistance_i = tmiMoveInfo.tbpTargetPose.Location.X - tmiMoveInfo.tbpStartingPose.Location.X
                intX_i = tmiMoveInfo.tbpTargetPose.Location.Y - tmiMoveInfo.tbpStartingPose.Location.Y
                For intParticleNumber = 0 To 31
                    tbpCurvePose = tbpParticleStartPose(intParticleNumber)
                    tbpCurvePose.Location.X += intDistance_i
                    tbpCurvePose.Location.Y += intX_i
                    ' The shifted target is clamped into the map. For example, with intMapHeight
                    ' 500, a Y of 520 becomes 499 and a Y of -4 becomes 0.
                    tbpCurvePose.Location.Y = Math.Max(Math.Min(tbpCurvePose.Location.Y, intMapHeight - 1), 0)
                    tbpCurvePose.Location.X = Math.Max(Math.Min(tbpCurvePose.Location.X, intMapWidth - 1), 0)
                    tbpParticleProposalPose(intParticleNumber) = ftnCurve_DR(tbpParticleStartPose(intParticleNumber), sngDistanceTravelled, tbpCurvePose, True)
                Next
            Case Else
                If boolDebugRBPF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGenerateProposal:  Unexpected type of Move " & modPublicDeclarations.tmiMoveInfo.tomTypeOfMove.ToString)
                Array.Copy(tbpParticlePose, tbpParticleProposalPose, 32)
        End Select
        ' Noise is added after every branch, including the unexpected-move case.
        Call subAddPropsalNoiseAll()
    End Sub
    Public Sub subAddPropsalNoiseAll()
        ' Adds Noise to all Particles
        If tmiMoveInfo.boolBotIsMoving Then Exit Sub
        Randomize()
        For intParticleNumber As Integer = 0 To 31
            ' Rnd() * 6 - 3 gives a uniform offset in [-3, 3). For example, Rnd() = 0.25 gives
            ' -1.5.
            tbpParticleProposalPose(intParticleNumber).Location.X += Rnd() * 6 - 3
            tbpParticleProposalPose(intParticleNumber).Location.Y += Rnd() * 6 - 3
            ' Clamping keeps the noisy pose inside the map so later array indexing stays in range.
            tbpParticleProposalPose(intParticleNumber).Location.Y = Math.Max(Math.Min(tbpParticleProposalPose(intParticleNumber).Location.Y, intMapHeight - 1), 0)
            tbpParticleProposalPose(intParticleNumber).Location.X = Math.Max(Math.Min(tbpParticleProposalPose(intParticleNumber).Location.X, intMapWidth - 1), 0)
            ' The orientation is jittered by up to ±3 and wrapped by ftnConvertTo360.
            tbpParticleProposalPose(intParticleNumber).Orientation = ftnConvertTo360(tbpParticleProposalPose(intParticleNumber).Orientation + Rnd() * 6 - 3)
        Next
    End Sub
    Public Sub subLocalizeParticles()
        ' Scan matching runs only when ftnNonFlatWall reports usable geometry. Otherwise every
        ' particle just takes its proposal.
        If ftnNonFlatWall() Then
            For intParticleNumber As Integer = 0 To 31
                ' ftnPoseFrom2DScan refines the proposal against this particle's own map and
                ' writes the match error into sngPoseError.
                tbpParticlePose(intParticleNumber) = ftnPoseFrom2DScan(tbpParticleProposalPose(intParticleNumber), intParticleNumber, sngPoseError(intParticleNumber), True)
                ' A match with error above sngOkError is thrown away, and the dead-reckoned
                ' proposal is kept instead.
                If sngPoseError(intParticleNumber) > sngOkError Then tbpParticlePose(intParticleNumber) = tbpParticleProposalPose(intParticleNumber)
                ' Example: an old average of 4 and a new error of 8 give (4*3 + 8) / 4 = 5.
                sngPoseErrorAvg(intParticleNumber) = (sngPoseErrorAvg(intParticleNumber) * 3 + sngPoseError(intParticleNumber)) / 4
                ' Uncertainties are capped at 20 so a long run of poor matches cannot grow them
                ' without limit.
                tbpParticlePose(intParticleNumber).OrientationUncertainty = Math.Min(tbpParticlePose(intParticleNumber).OrientationUncertainty, 20)
                tbpParticlePose(intParticleNumber).LocationUncertainty.X = Math.Min(tbpParticlePose(intParticleNumber).LocationUncertainty.X, 20)
                tbpParticlePose(intParticleNumber).LocationUncertainty.Y = Math.Min(tbpParticlePose(intParticleNumber).LocationUncertainty.Y, 20)
                ' The map is updated for every particle, but the called routine writes only when
                ' this particle's errors pass its gate.
                Call subConvertScanToMapOccupencyOdds(intParticleNumber)
            Next
        Else
            If boolDebugRBPF Then frmDebug.subWriteLogs("***********************  subLocalizeParticles :  ftnNonFlatWall ")
            Call subSetPoseEqProposal()
        End If
        If boolDebugRBPF Then frmDebug.subWriteShortPose(ftnElapsedTimeS() & " subLocalizeParticles: " & intBestParticle & ": :  tbpParticlePose ", tbpParticlePose(intBestParticle))
    End Sub
    Public Sub subSetPoseEqProposal()
        ' Sets Particle Poses equal to proposed Poses
        Array.Copy(tbpParticleProposalPose, tbpParticlePose, 32)
        For intParticleNumber As Integer = 0 To 31
            ' Errors are raised to at least sngOkError, so an unmatched particle is not treated as
            ' well localized.
            sngPoseError(intParticleNumber) = Math.Max(sngPoseError(intParticleNumber), sngOkError)
        Next
    End Sub
    Public Sub subConvertScanToMapOccupencyOdds(ByRef intParticleNumber As Integer)
        ' Converts the Scan to Odds of Occupency for the Grid Squares ahead
        Dim tbpPose As typeBotPose
        Dim sngAngle_r As Single
        Dim sngCos As Single
        Dim sngSin As Single
        Dim sngRange As Single
        Dim intEndX_i As Integer
        Dim intEndY_i As Integer
        Dim intX_i As Integer
        Dim intY_i As Integer
        Dim tmcCoordinate As typeMapCoordinate
        Dim boolFullRangeBeamEnds As Boolean
        Dim sngBeamAngle_r As Single

        ' Only particles with a low current error and an acceptable average write to their map.
        ' This keeps badly placed particles from corrupting it.
        If sngPoseError(intParticleNumber) < sngLowError And sngPoseErrorAvg(intParticleNumber) < sngOkError Then
            ' Resets the shared once-per-scan flags before this particle's rays are traced.
            ReDim boolCellUpdated(intMapWidth, intMapHeight)
            tbpPose = tbpParticlePose(intParticleNumber)
            ' 0.017453 converts degrees to radians.
            sngAngle_r = tbpPose.Orientation * 0.017453
            sngCos = Math.Cos(sngAngle_r)
            sngSin = Math.Sin(sngAngle_r)

            ' The scanner's offset from the bot's centre is rotated by the heading to find the ray
            ' origin. Y is subtracted because map rows increase opposite to the heading's sine,
            ' which matches the -Sin used for the beam ends.
            intX_i = CInt(tbpPose.Location.X + Math.Round(tmcScanVectorOffset.X * sngCos - tmcScanVectorOffset.Y * sngSin))
            intY_i = CInt(tbpPose.Location.Y - Math.Round(tmcScanVectorOffset.Y * sngCos + tmcScanVectorOffset.X * sngSin))

            For intAngle As Integer = 0 To 639
                sngRange = trvScanVectors(intAngle).sngRange_i
                ' Beams no longer than the bot radius are ignored.
                If sngRange > sngBotRadius_i Then
                    boolFullRangeBeamEnds = False
                    If boolKinectConnected Then
                        ' With the Kinect connected, each group of four beams uses the longest
                        ' range among them. Combined with the step of 3 added at the end of the
                        ' loop, only every fourth index starts a ray.
                        For intBeam = 1 To 3
                            If trvScanVectors(intAngle + intBeam).sngRange_i > sngRange Then
                                sngRange = trvScanVectors(intAngle + intBeam).sngRange_i
                                trvScanVectors(intAngle).sngRange_i = sngRange
                            End If
                        Next
                    End If
                    sngBeamAngle_r = (trvScanVectors(intAngle).sngAngle + tbpPose.Orientation) * 0.017453
                    intEndX_i = CInt(intX_i + Math.Round(sngRange * Math.Cos(sngBeamAngle_r)))
                    intEndY_i = CInt(intY_i + Math.Round(sngRange * (-Math.Sin(sngBeamAngle_r))))
                    ' A beam ending on or past the map border is shortened one unit at a time
                    ' until it lands inside. It is then flagged so its end cell is not marked
                    ' occupied, because that end is not a real hit.
                    While (intEndY_i <= 0 Or intEndY_i >= intMapHeight - 1 Or intEndX_i <= 0 Or intEndX_i >= intMapWidth - 1) And sngRange > sngBotRadius_i
                        boolFullRangeBeamEnds = True
                        sngRange -= 1
                        intEndX_i = CInt(intX_i + Math.Round(sngRange * Math.Cos(sngBeamAngle_r)))
                        intEndY_i = CInt(intY_i + Math.Round(sngRange * (-Math.Sin(sngBeamAngle_r))))
                    End While
                    tmcCoordinate = ftnFirstPointOnLine(intX_i, intY_i, intEndX_i, intEndY_i)
                    Dim CoordX_i As Integer = tmcCoordinate.X
                    Dim CoordY_i As Integer = tmcCoordinate.Y
                    ' Walks the cells from the first point after the origin toward the end. Each
                    ' free cell gets an empty update, and the walk stops at the first cell already
                    ' marked occupied.
                    While Not CoordX_i = intEndX_i Or Not CoordY_i = intEndY_i
                        ' An occupied cell on the path also gets an empty update before the walk
                        ' stops there.
                        If boolOccupiedCell(intParticleNumber, CoordX_i, CoordY_i) Then
                            Call subUpdateCellOccupencyEmpty(intParticleNumber, CoordX_i, CoordY_i)
                            Exit While
                        Else
                            Call subUpdateCellOccupencyEmpty(intParticleNumber, CoordX_i, CoordY_i)
                        End If
                        e2 = 2 * Err
                        If e2 > -dy Then
                            Err -= dy
                            CoordX_i += sx
                        End If
                        If e2 < dx Then
                            Err += dx
                            CoordY_i += sy
                        End If
                    End While
                    ' The end cell gets a full update only for real hits. If the walk stopped
                    ' early, that is the blocking cell. Example: odds 32 halve to 16 and the cell
                    ' becomes unoccupied, so the full update then sets it to 255.
                    If boolFullRangeBeamEnds = False Then
                        Call subUpdateCellOccupencyFull(intParticleNumber, CoordX_i, CoordY_i)
                    End If
                End If
                If boolKinectConnected Then intAngle += 3
            Next
        End If
    End Sub
    ''' <summary>
    ''' Odds of 16 mean unknown and are drawn grey. Above 16 the cell is occupied, below 16 it is
    ''' empty.
    ''' </summary>
    Public Sub subUpdateCellOccupencyEmpty(ByRef intParticleNumber As Integer, ByRef intLocX As Integer, ByRef intLocY As Integer)
        ' Updates an Empty Grid Cell's Odds of Occupency
        If Not boolCellUpdated(intLocX, intLocY) Then
            boolCellUpdated(intLocX, intLocY) = True
            ' An unknown cell jumps straight to 1, which is the most empty value.
            If byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 16 Then
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 1
                boolOccupiedCell(intParticleNumber, intLocX, intLocY) = False
            Else
                ' Otherwise the odds are halved, with a floor of 1. Example: 255 goes to 127, then
                ' 63, 31 and 15, and at 15 the cell is no longer occupied.
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = CByte(Math.Max(byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) \ 2, 1))
                boolOccupiedCell(intParticleNumber, intLocX, intLocY) = byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) > 16
            End If
        End If
    End Sub
    Public Sub subUpdateCellOccupencyFull(ByRef intParticleNumber As Integer, ByRef intLocX As Integer, ByRef intLocY As Integer)
        ' Updates a Full Grid Cell's Odds of Occupency
        If Not boolOccupiedCell(intParticleNumber, intLocX, intLocY) Then
            ' Marking the cell as updated stops later rays in the same scan from clearing it.
            boolCellUpdated(intLocX, intLocY) = True
            ' An unknown cell jumps straight to 255.
            If byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 16 Then
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = 255
                boolOccupiedCell(intParticleNumber, intLocX, intLocY) = True
            Else
                ' Otherwise the odds are doubled, with a cap of 255. Example: 8 doubles to 16,
                ' which is still not occupied, so the next hit finds 16 and sets 255.
                byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) = CByte(Math.Min(byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) * 2, 255))
                boolOccupiedCell(intParticleNumber, intLocX, intLocY) = byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY) > 16
            End If
        End If
    End Sub
    Public Sub subConvertOccupencyOddsToMap(ByRef intParticleNumber As Integer)
        ' Converts Arrays to bmpMap and Displays
        Dim bmdData As BitmapData = ftnLockMap()
        Dim ptrBuffer As IntPtr = bmdData.Scan0
        ' The buffer size uses the absolute stride, because a bottom-up bitmap reports a negative
        ' stride.
        Dim intBytes As Integer = Math.Abs(bmdData.Stride) * intMapHeight
        Dim arrayRGBValues(intBytes - 1) As Byte
        Copy(ptrBuffer, arrayRGBValues, 0, intBytes)
        Dim intPosition As Integer
        Dim intMapRowOffset As Integer = intMapWidth * 4
        Dim intMapColOffset As Integer
        Dim byteOccupencyOdds As Byte
        For intLocX As Integer = 0 To intMapWidth - 1                                       ' Formats Image
            intMapColOffset = intLocX * 4
            For intLocY As Integer = 0 To intMapHeight - 1
                ' Rows are indexed with intMapWidth * 4 as the row length.
                intPosition = intMapRowOffset * intLocY + intMapColOffset
                byteOccupencyOdds = byteParticleMapOccupencyOdds(intParticleNumber, intLocX, intLocY)
                ' Unknown cells are drawn light grey (223), empty cells white and occupied cells
                ' black.
                If byteOccupencyOdds = 16 Then
                    arrayRGBValues(intPosition) = 223
                    arrayRGBValues(intPosition + 1) = 223
                    arrayRGBValues(intPosition + 2) = 223
                    arrayRGBValues(intPosition + 3) = 255
                ElseIf byteOccupencyOdds < 16 Then
                    arrayRGBValues(intPosition) = Color.White.B
                    arrayRGBValues(intPosition + 1) = Color.White.G
                    arrayRGBValues(intPosition + 2) = Color.White.R
                    arrayRGBValues(intPosition + 3) = Color.White.A
                Else
                    arrayRGBValues(intPosition) = Color.Black.B
                    arrayRGBValues(intPosition + 1) = Color.Black.G
                    arrayRGBValues(intPosition + 2) = Color.Black.R
                    arrayRGBValues(intPosition + 3) = Color.Black.A
                End If
            Next
        Next
        ' The edited bytes are written back before the bitmap is cloned for display and then
        ' unlocked.
        Copy(arrayRGBValues, 0, ptrBuffer, intBytes)                            ' Convert array back to BitMap
        frmTorreRioTop.frmMain.myMap.Image = bmpMap.Clone()
        Call subUnLockMap(bmdData)
        frmTorreRioTop.frmMain.myMap.Refresh()
    End Sub
    Public Sub subPruneBadMaps()
        ' Eliminates runaway Particle Filters
        If sngPoseErrorAvg(intBestParticle) >= sngUnacceptableError Then Exit Sub
        Dim intWorstParticle As Integer = ftnWorstParticle()
        ' The worst particle is replaced only when the best average is under 60% of the worst.
        ' Example: best 2 and worst 5 gives 2 < 3, so the worst is replaced. Best 2 and worst 3
        ' gives 2 < 1.8, which fails, so it is kept.
        If sngPoseErrorAvg(intBestParticle) < sngPoseErrorAvg(intWorstParticle) * 0.6 Then
            Call subCopyParticle(intBestParticle, intWorstParticle)
        End If
    End Sub
    ''' <summary>
    ''' Copies the errors, all three poses and every cell of the distance, odds and occupied arrays.
    ''' The cost is proportional to intMapWidth × intMapHeight.
    ''' </summary>
    Public Sub subCopyParticle(ByRef intSourceParticle As Integer, ByRef intDestinationParticle As Integer)
        ' Copies a Particle
        Dim intLocX As Integer
        Dim intLocY As Integer
        sngPoseError(intDestinationParticle) = sngPoseError(intSourceParticle)
        sngPoseErrorAvg(intDestinationParticle) = sngPoseErrorAvg(intSourceParticle)
        tbpParticlePose(intDestinationParticle) = tbpParticlePose(intSourceParticle)
        tbpParticleStartPose(intDestinationParticle) = tbpParticleStartPose(intSourceParticle)
        tbpParticleProposalPose(intDestinationParticle) = tbpParticleProposalPose(intSourceParticle)
        For intLocX = 0 To intMapWidth - 1
            For intLocY = 0 To intMapHeight - 1
                intDistanceFromWallSquaredArray_i2(intDestinationParticle, intLocX, intLocY) = intDistanceFromWallSquaredArray_i2(intSourceParticle, intLocX, intLocY)
                byteParticleMapOccupencyOdds(intDestinationParticle, intLocX, intLocY) = byteParticleMapOccupencyOdds(intSourceParticle, intLocX, intLocY)
                boolOccupiedCell(intDestinationParticle, intLocX, intLocY) = boolOccupiedCell(intSourceParticle, intLocX, intLocY)
            Next
        Next
    End Sub
    ''' <summary>
    ''' The search starts from particle 0. A particle takes over only if its average error is
    ''' strictly lower and its pose cell lies at least the bot radius from a wall, so that the bot
    ''' fits there. On ties the lower index wins.
    ''' </summary>
    Public Function ftnBestParticle() As Integer
        ' Finds the best Particle in the Array
        Dim intBestParticle As Integer

        For intParticleNumber As Integer = 0 To 31
            If sngPoseErrorAvg(intParticleNumber) < sngPoseErrorAvg(intBestParticle) Then
                ' Squared distances are compared with the squared radius, which avoids a square
                ' root.
                If intDistanceFromWallSquaredArray_i2(intParticleNumber, tbpParticlePose(intParticleNumber).Location.X, tbpParticlePose(intParticleNumber).Location.Y) >= intBotRadiusSquared_i2 Then
                    intBestParticle = intParticleNumber
                End If
            End If
        Next
        Return intBestParticle
    End Function
    ''' <summary>
    ''' Starts at particle 0 and keeps the first particle with the highest average error. If all
    ''' averages are equal it returns 0.
    ''' </summary>
    Public Function ftnWorstParticle() As Integer
        ' Finds the worst Particle in the Array
        Dim intWorstParticle As Integer

        For intParticleNumber As Integer = 1 To 31
            If sngPoseErrorAvg(intParticleNumber) > sngPoseErrorAvg(intWorstParticle) Then intWorstParticle = intParticleNumber
        Next
        Return intWorstParticle
    End Function
    ''' <summary>
    ''' Shifts every particle by the same offset and rotation. Start and proposal poses are set to
    ''' the result, so the next proposal starts from the shifted pose. The location is not clamped
    ''' to the map here.
    ''' </summary>
    Public Sub subChangeParticlePose(intOffsetX As Integer, intOffsetY As Integer, intOffsetOrientation As Integer)
        ' Change the Pose of each Particle by a fixed amount
        Try
            If boolSlamMode = False Then Exit Sub
            frmDebug.subWriteLogs(" subChangeParticlePose :  " & intOffsetX & ", " & intOffsetY & " at " & intOffsetOrientation)
            For intParticleNumber As Integer = 0 To 31
                frmDebug.subWritePose(ftnElapsedTimeS() & " subChangeParticlePose:    old " & intParticleNumber, tbpParticlePose(intParticleNumber))
                tbpParticlePose(intParticleNumber).Orientation = ftnConvertTo360(tbpParticlePose(intParticleNumber).Orientation + intOffsetOrientation)
                tbpParticlePose(intParticleNumber).Location.X += intOffsetX
                tbpParticlePose(intParticleNumber).Location.Y += intOffsetY
                frmDebug.subWritePose(ftnElapsedTimeS() & " subChangeParticlePose:   new " & intParticleNumber, tbpParticlePose(intParticleNumber))
                tbpParticleStartPose(intParticleNumber) = tbpParticlePose(intParticleNumber)
                tbpParticleProposalPose(intParticleNumber) = tbpParticlePose(intParticleNumber)
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subChangeParticlePose :  " & ex.ToString)
        End Try
    End Sub
End Module
