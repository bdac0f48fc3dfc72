' Keeps the robot following a person or object. subFollow runs a polling loop that pauses 100 ms
' each pass and localizes the robot on every pass. When a scan reports a detection, the loop
' passes it through ftnScanDetectedLocation and then ftnDriveToFollowLocation, which plans a path
' and stops short of the target. When the target is lost, the loop waits a few passes, drives to
' the last known spot, asks ftnAzureFindPerson for a bearing to a person in a photo, and finally
' turns in place to search. Module fields carry the previous detection, its time and a search
' counter from pass to pass. ftnCalculateDetectedObjectTrajectory uses these fields to estimate
' the target's speed and heading.
Imports TorreRio.frmArm ' defines structure for spinning the arm motors

Module modFollow
   '-----------------------modFollow Declarations-------------------------
   ' subFollow()    
   ' ftnCalculateDetectedObjectTrajectory(ByRef tmcDetectedObject As typeMapCoordinate, ByRef tmcPreviousDetectedObject As typeMapCoordinate, ByRef timeOfFollowObjectDetection As DateTime, ByRef timePreviousDetection As DateTime) As typeRangeVector
   ' ftnDriveToFollowLocation(ByRef tmcDestination As typeMapCoordinate, ByRef sngStopDistance_i As Single) As typeBotPose
   ' ftnSearchOrientation(ByRef tmcOrigin As typeMapCoordinate) As Single
   ' ftnValidLocationForMove(ByRef tmcFollowDestination As typeMapCoordinate) As Boolean
   ' ftnLocationMinusStopDistance(ByRef tmcLocation As typeMapCoordinate, ByRef sngStopDistance_i As Single) As typeMapCoordinate
   ' ftnScanDetectedLocation(ByVal tmcDestination As typeMapCoordinate) As typeMapCoordinate
   ' ftnAzureFindPerson() As Task(Of Single)   return angle to person
   '--------------------------------------------------------------------
   ' == Defined in modPublicDeclarations ==
   ' Structure typeRangeVector   
   '      sngRange_i As single            'Range (centimeters)
   '      sngAngle As single              'Angle (Degrees)
   '-----------------------------------
   Private tmcPreviousDetectedObject As typeMapCoordinate
   ''' <summary>
   ''' Time of the latest accepted detection or search reset. subFollow compares it with Now for its
   ''' 120 s exit test and its 5 s Azure window, so every sighting and search turn refreshes it.
   ''' </summary>
   Private timeOfFollowObjectDetection As Date = Now
   ''' <summary>
   ''' True after a valid scan detection. It lets the next detection compute a trajectory, and it
   ''' lets subFollow drive to the last known location after the target is lost.
   ''' </summary>
   Private boolObjectDetectedViaScanPrevious As Boolean = False
   ''' <summary>
   ''' Number of search turns taken. subFollow only turns while it is below 4, and it resets the
   ''' counter at session start, on each valid scan detection and on each Azure sighting.
   ''' </summary>
   Private intSearchCounter As Integer = 0
   ''' <summary>
   ''' Time of the previous valid detection. The trajectory calculation divides the distance moved
   ''' by the time elapsed since this moment.
   ''' </summary>
   Private timePreviousDetection As Date = Now

   ''' <summary>
   ''' Signature that lets subFollow be re-run through the main form's Invoke.
   ''' </summary>
   Public Delegate Sub DelegateFollow()

   Public Function ftnScanDetectedLocation(ByVal tmcDestination As typeMapCoordinate) As typeMapCoordinate
       ' tmcScanDetectedObject detected in scan
       ' Copy tmcDestination to tmcLocation 
       ' If tmcScanDetectedObject is valid then
       '                                      Copy tmcScanDetectedObject to tmcLocation
       '                                      Copy Now to ObjectDetectionTime
       '                                      If detection is sequential scans
       '                                          Call ftnCalculateDetectedObjectTrajectory 
       '                                      Save Now in timePreviousDetection 
       ' End if
       ' Return tmcLocation
       '------------------------------------------------------------------

       Const strProcedure As String = NameOf(ftnScanDetectedLocation)

       ' Defaults to the caller's aim point, so an absent or invalid detection returns
       ' tmcDestination unchanged.
       Dim tmcLocation As typeMapCoordinate ' Location to be returned

       tmcLocation = tmcDestination ' set return location to default aim point

       If boolObjectDetectedViaScan Then  ' objects are located

           ' The local copy matters: ftnValidLocationForMove takes it ByRef and clamps it to the
           ' map array, so the clamped coordinate is the one returned and saved as the previous
           ' detection.
           Dim tmcDetectedObject As typeMapCoordinate = tmcScanDetectedObject

           If ftnValidLocationForMove(tmcDetectedObject) Then
               tmcLocation = tmcDetectedObject
               timeOfFollowObjectDetection = Now
               ' Speed and heading are computed only when an earlier valid detection exists to
               ' measure from.
               If boolObjectDetectedViaScanPrevious Then
                   trvDetectedObjectTrajectory = ftnCalculateDetectedObjectTrajectory(tmcDetectedObject, tmcPreviousDetectedObject, timeOfFollowObjectDetection, timePreviousDetection)
               End If
               ' Time, flag and position are saved after the trajectory call, so the next
               ' detection measures against this one.
               timePreviousDetection = Now
               boolObjectDetectedViaScanPrevious = True
               ' A fresh sighting gives the search its full four turns again.
               intSearchCounter = 0
               tmcPreviousDetectedObject = tmcDetectedObject
           End If


           If boolDebugDrive Then
               frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ==============  ftnScanDetectedLocation:   ftnScanDetectedLocation   ", tmcLocation)
           End If
       End If

       Return tmcLocation

   End Function ' ftnScanDetectedLocation()
   ''' <summary>
   ''' Returns a point about sngStopDistance_i short of tmcLocation along the planned path, so the
   ''' robot halts before reaching the target. It falls back to the robot's own location when the
   ''' target is too close, too far behind, unreachable, or when an error occurs.
   ''' </summary>
   Public Function ftnLocationMinusStopDistance(ByRef tmcLocation As typeMapCoordinate,
                                               ByRef sngStopDistance_i As Single) As typeMapCoordinate

       Const strProcedure As String = NameOf(ftnLocationMinusStopDistance)

       Dim tmcCurrentLocation As typeMapCoordinate
       Dim timeLimit As DateTime
       Try
           ' A zero stop distance means drive right onto the location, so no path walk is needed.
           If sngStopDistance_i = 0 Then
               tmcCurrentLocation = tmcLocation
           Else

               ' Walking starts from the robot's own cell, so the result lies on the path from the
               ' robot to the target.
               tmcCurrentLocation = tbpBotPose.Location

               ' only find path to tmcDestination if enough distance
               If ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcLocation) > sngStopDistance_i + 3 And
               Math.Abs(ftnTurnAngle(tbpBotPose, tmcLocation)) < 145 Then

                   If ftnGeneratePathToDestination(tmcLocation, tbpBotPose.Location) Then ' path has been created

                       ' Caps the walk at one second so a path that never comes within the stop
                       ' distance cannot stall the follow loop.
                       timeLimit = Now.AddMilliseconds(1000) ' limit time to get close to 

                       ' Steps from neighbor to neighbor along the generated path until the cell
                       ' is within the stop distance of the target. For example, with a stop
                       ' distance of 30 the walk halts at the first path cell within 30 cm of the
                       ' target.
                       While ftnDistanceBetweenLocations_i(tmcLocation, tmcCurrentLocation) > sngStopDistance_i And
                           Not boolStop And Now < timeLimit And Not boolShutDown
                           ' Move to next cell closest to the destination and clear of obstacles.
                           tmcCurrentLocation = ftnLowestValueNeighbor(tmcCurrentLocation)
                       End While

                       ' Reaching the limit only logs. The cell reached so far is still returned.
                       If Now.CompareTo(timeLimit) >= 0 Then
                           frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocationMinusStopDistance :  timeOut")
                       End If

                       If boolDebugDrive Then
                           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & "  ftnLocationMinusStopDistance:  ", tmcCurrentLocation)
                       End If
                   Else ' No Path Found
                       If boolDebugDrive Then
                           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnLocationMinusStopDistance :  No Path Found ", tmcCurrentLocation)
                       End If
                   End If
               Else ' destination too close
                   If boolDebugDrive Then
                       frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnLocationMinusStopDistance :  Object too close ", tmcCurrentLocation)
                   End If
                   tmcCurrentLocation = tbpBotPose.Location ' return current location
               End If
           End If

           ' Prevent corruption of path by ftnDriveToDestinationTop()
           ftnGeneratePathToDestination(tmcCurrentLocation, tbpBotPose.Location)
       Catch ex As Exception
           ' On any failure the current location is returned, so the caller's drive becomes a
           ' no-move.
           frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnLocationMinusStopDistance :  " & ex.ToString)
           tmcCurrentLocation = tbpBotPose.Location ' return current location

       End Try
       Return tmcCurrentLocation
   End Function ' ftnLocationMinusStopDistance()

   ''' <summary>
   ''' Accepts a cell only if it is outside the robot's radius from a wall, is not grey space, is at
   ''' least min(11, radius + 5) cm from a wall, and needs a turn under 145 degrees. With radius 20
   ''' the two wall tests need more than 20 cm and at least 11 cm; with radius 5 they need more than
   ''' 5 cm and at least 10 cm.
   ''' </summary>
   Public Function ftnValidLocationForMove(ByRef tmcFollowDestination As typeMapCoordinate) As Boolean

       ' Clamping happens before any array lookup. Because the parameter is ByRef, the caller's
       ' coordinate is also replaced by the clamped one.
       tmcFollowDestination = ftnCheckMapArrayLimits(tmcFollowDestination)

       Return (intDistanceFromWallSquaredArray_i2(intBestParticle, tmcFollowDestination.X, tmcFollowDestination.Y) > intBotRadiusSquared_i2 And ' not in a wall
               Not boolGreySpace(tmcFollowDestination.X, tmcFollowDestination.Y) And  ' not in grey space'
               Math.Sqrt(intDistanceFromWallSquaredArray_i2(intBestParticle, tmcFollowDestination.X, tmcFollowDestination.Y)) >=
                     Math.Min(11, (sngBotRadius_i + 5)) And ' greater than Radius + 5  cm or 11, 
               Math.Abs(ftnTurnAngle(tbpBotPose, tmcFollowDestination)) < 145) ' turn angle is not too great

   End Function

   Public Function ftnDriveToFollowLocation(ByRef tmcDestination As typeMapCoordinate,
                                          ByRef sngStopDistance_i As Single) As typeBotPose
       ' Find path to move to location short of tmcDestination and find pose facing tmcDestination.
       ' If tmcDestination is valid 
       '    Set stop distance before object detected
       '    Drive to Follow Location

       Const strProcedure As String = NameOf(ftnDriveToFollowLocation)

       Const boolDisplayCostArray As Boolean = True

       Dim boolDebugNudge As Boolean = True ' display debugging message at start of routine
       ' True to display message regarding outcome. 

       Dim tmcMovePoint As typeMapCoordinate
       Dim sngPointAngle As Single
       Dim tbpMovePose As typeBotPose

       Dim sngTurnAngle As Single

       Try

           ' Defaults to the current pose, so the invalid-destination path returns where the robot
           ' already is.
           tbpMovePose = tbpBotPose

           If ftnValidLocationForMove(tmcDestination) Then

               ' The move point stops short of the target, and the pose at that point faces the
               ' target so the robot ends up looking at it.
               tmcMovePoint = ftnLocationMinusStopDistance(tmcDestination, sngStopDistance_i)
               sngPointAngle = ftnP1ToP2Angle(tmcMovePoint, tmcDestination)
               tbpMovePose = ftnConvertToPose(tmcMovePoint, sngPointAngle)
               ' shift target back along projected path to allow stoping distance 

               If ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcMovePoint) > 6 Then
                   If boolDebugDrive Then
                       frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnDriveToFollowLocation :   ", tmcMovePoint)
                   End If
                   ' When the stop point is more than 6 cm away, the robot drives the planned path
                   ' to the facing pose, and 6 is also passed to the drive call.
                   Call ftnDriveToDestinationTop(tbpBotPose, tbpMovePose, False, 6, False)
               Else
                   ' When already at the stop point, the robot only turns in place, and only if
                   ' the heading error exceeds 10 degrees; smaller errors need no move.
                   If Math.Abs(ftnTurnAngle(tbpBotPose, tmcDestination)) > 10 And Math.Abs(ftnTurnAngle(tbpBotPose, tmcDestination)) < 145 Then
                       If boolDebugDrive Then
                           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnDriveToFollowLocation :  Turn To Target ", tmcDestination)
                       End If
                       Call ftnBotTurnToTarget(tbpBotPose, tmcDestination)
                   Else
                       If boolDebugDrive Then
                           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnDriveToFollowLocation :  No Move - Turn Angle = " & Math.Abs(ftnTurnAngle(tbpBotPose, tmcDestination)) & " / tmcDestination ", tmcDestination)
                       End If
                   End If
               End If
               tbpMovePose = tbpBotPose
           Else
               ' boolDebugNudge is True, so an invalid destination always logs the values behind
               ' each test in ftnValidLocationForMove.
               If boolDebugNudge Or boolDebugDrive Then
                   frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnDriveToFollowLocation :    tmcDestination not valid ", tmcDestination)
                   frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToFollowLocation :      Distance From Wall " & Math.Sqrt(intDistanceFromWallSquaredArray_i2(intBestParticle, tmcDestination.X, tmcDestination.Y)))
                   frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToFollowLocation :      Not grey Space " & Not boolGreySpace(tmcDestination.X, tmcDestination.Y))
                   frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToFollowLocation :      Turn Angle " & Math.Abs(ftnTurnAngle(tbpBotPose, tmcDestination)))
               End If
           End If

           If boolDebugDrive Then
               frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToFollowLocation :  END ")
           End If
           ' The returned pose is wherever the robot ends up after any motion, not the planned
           ' pose.
           tbpMovePose = tbpBotPose  ' return current pose
       Catch ex As Exception
           frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnDriveToFollowLocation :  " & ex.ToString)
       End Try
       Return tbpMovePose

   End Function ' ftnDriveToFollowLocation()
   Public Function ftnCalculateDetectedObjectTrajectory(ByRef tmcDetectedObject As typeMapCoordinate,
                                                    ByRef tmcPreviousDetectedObject As typeMapCoordinate,
                                                    ByRef timeOfFollowObjectDetection As DateTime,
                                                    ByRef timePreviousDetection As DateTime) As typeRangeVector

       ' Calculate trajectoy of object
       ' Called by ftnScanDetectedLocation()
       ' Return trvDetectedObjectTrajectory (Angle in domain 0 - 359.9) in degrees and velocity in cm/s
       Const strProcedure As String = NameOf(ftnCalculateDetectedObjectTrajectory)


       ' Speed in cm/s equals the distance between the two detections divided by this interval.
       Dim sngTimeElapsed As Single ' time (seconds) between detectin of objects when there is a previous detection
       Dim sngDetectedObjectVeolocity As Single

       Try

           ' Calculate trvDetectedObjectTrajectory:

           sngTimeElapsed = CSng(Now.Subtract(timePreviousDetection).TotalSeconds)

           ' For example, 15 cm moved in 0.5 s gives 30 cm/s.
           sngDetectedObjectVeolocity = ftnDistanceBetweenLocations_i(tmcDetectedObject, tmcPreviousDetectedObject) / sngTimeElapsed

           ' Sudden jumps are rejected: a speed is kept only below 60 cm/s and within 20 cm/s of
           ' the stored speed. For example, from a stored 10, a new 25 is kept and a new 35 stores
           ' 0. After a reset to 0, only speeds under 20 are accepted.
           If sngDetectedObjectVeolocity < 60 And Math.Abs(sngDetectedObjectVeolocity - trvDetectedObjectTrajectory.sngRange_i) < 20 Then
               trvDetectedObjectTrajectory.sngRange_i = sngDetectedObjectVeolocity
           Else
               trvDetectedObjectTrajectory.sngRange_i = 0
           End If

           ' Heading points from the previous detection to the current one, so it is the object's
           ' direction of travel.
           trvDetectedObjectTrajectory.sngAngle = ftnP1ToP2Angle(tmcPreviousDetectedObject, tmcDetectedObject)

           ' These parameters are ByRef. When called from ftnScanDetectedLocation, the module's
           ' previous-detection fields are updated here.
           timePreviousDetection = timeOfFollowObjectDetection
           tmcPreviousDetectedObject = tmcDetectedObject
           Return trvDetectedObjectTrajectory

       Catch ex As Exception
           ' Logs both coordinates and both times so a bad interval or position can be traced.
           frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnCalculateDetectedObjectTrajectory :  " & ex.ToString)
           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " EftnCalculateDetectedObjectTrajectory : tmcDetectedObject ", tmcDetectedObject)
           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " EftnCalculateDetectedObjectTrajectory : tmcPreviousDetectedObject ", tmcPreviousDetectedObject)
           frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnCalculateDetectedObjectTrajectory : timeOfFollowObjectDetection =  " & timeOfFollowObjectDetection)
           frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnCalculateDetectedObjectTrajectory : timePreviousDetection =  " & timePreviousDetection)
       End Try

   End Function ' ftnCalculateDetectedObjectTrajectory()
   Public Function ftnSearchOrientation(ByRef tmcOrigin As typeMapCoordinate) As Single
       Const strProcedure As String = NameOf(ftnSearchOrientation)

   End Function
   Public Async Sub subFollow()
       Const strProcedure As String = NameOf(subFollow)

       Const delay_ms = 100 '  delay between map updates

       Const boolInvokeRequired As Boolean = False

       Dim boolReturn As Boolean


       Dim tmcDestination As typeMapCoordinate
       Dim trvTarget As typeRangeVector
       Dim tmcObstacleImpliedLocation As typeMapCoordinate
       Dim sngPersonAngle As Single
       Dim armPose As typeArmAngles


       If frmTorreRioTop.frmMain.InvokeRequired And boolInvokeRequired Then

           frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " --------------  subFollow :  Invoke")

           Dim d As New DelegateFollow(AddressOf subFollow) ' 
           frmTorreRioTop.frmMain.Invoke(d, New Object() {}) ' 

       Else

           Try

               ' Stops a second follow session from starting while one is running.
               If boolFollowMode Then
                   Call subSpeak("play phrase  'I am already following you'")
                   Exit Sub
               End If


               ' Saves modes and speeds first so that both the normal exit and the exception exit
               ' can restore them.
               subSaveModesAndSpeeds()
               boolDetectObjectMode = True
               boolStop = False
               boolFollowMode = True

               ' Starts video when Azure is enabled, because ftnAzureFindPerson works from a
               ' captured photo.
               If Not boolVideoStarted And
                   boolEnableAzure Then
                   boolEnableVideo = True
                   boolVideoStart = True
               End If

               Call subSpeak("play phraseA  'I will follow you'")
               ' undock Vector

               If boolVectorSelected Then
                   Call ftnSendCommand("battery")
                   Call ftnSendCommand("headangle 45")
                   Call ftnSendCommand("undock")
               Else
                   ' Non-Vector robots get fixed follow accelerations and speeds, and derived
                   ' speeds are then recalculated from these values.
                   sngBotAngularAcceleration_dps2 = 150 ' set in ftnSpinBotOnceForImage()'
                   sngBotAngularVelocity_dps = 60  '  set in ftnSpinBot()
                   sngBotLinearAcceleration_cmps2 = 90 '  set in  ftnTorreRioMove_i()
                   sngBotLinearVelocity_cmps = 50 ' set in ftnInitializeBotTop()
                   sngBotLinearVelocityMax_cmps = 50 ' speed is varied by the move control 
                   Call subRecalculateBotSpeeds()
               End If

               strStatusDriving = "Follow Mode"


               ' Connect URG
               If Not boolUrgLaserOn And Not boolSimulatedMovement And
                   Not boolVectorSelected Then
                   ' Connects the laser scanner only on real hardware without a Vector robot.
                   ftnURG_Connect()
               End If

               ' get pose and localize
               tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
               ' Clears boolStop again after the initial localization, so the loop test starts
               ' from a cleared stop flag.
               boolStop = False

               ' move arm to observation angle
               If boolEnableArm And boolEnableAzure And Not boolVectorSelected Then
                   ' Raises the arm to an observation pose when the arm and Azure are both
                   ' enabled.
                   With armPose
                       .sngShoulder = 112
                       .sngElbow = 10
                       .sngWrist = 0
                       .sngGripperOpening = frmArm.sngGripperOpenAngle
                       .sngWristRotate = 0
                   End With
                   Call subMoveArmToAngles(armPose)
               End If

               trvTarget.sngRange_i = 0
               timeOfFollowObjectDetection = Now
               ' Counts consecutive passes without a scan detection after a sighting, before the
               ' robot drives to the last known spot.
               Dim intSearchLeftCounter As Integer = 0
               ' A new session starts with no earlier detection and its full four search turns.
               boolObjectDetectedViaScanPrevious = False
               intSearchCounter = 0

               ' VB's And binds tighter than Or, so both batteries must be above their triggers
               ' unless movement is simulated. The loop also pauses its work whenever a drive or
               ' move is still in progress.
               While boolFollowMode And Not boolShutDown And Not boolStop And
                   ((Now - timeOfFollowObjectDetection).TotalSeconds < 120) And
                   Not boolDrivingToDestination And
                   Not tmiMoveInfo.boolBotIsMoving And
                   (sngBotBatteryVoltage > sngDockTriggerBot And
                   Int(ftnLaptopBatteryLifePercent() * 100) > intDockTriggerPC Or
                    boolSimulatedMovement
                   )
                   ' Localize pose
                   tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolReturn)

                   ' Avoid localization takes you into an obstacle
                   ' Occurs when Radar Detection from above goes through a short glass table with cleaning bottles on it
                   ' Hits Table becauses the laser has short path length and goes through the bottles

                   If Not boolReturn And Not boolSimulatedMovement And
                   Not boolVectorSelected Then
                       ' After a failed localization, uncertainty is widened and localization
                       ' retried. Orientation grows by 25 until it reaches 125; after that, each
                       ' axis of location uncertainty grows by 10 up to 95. For example, 100
                       ' becomes 125, and on the next failure location grows.
                       If tbpBotPose.OrientationUncertainty < 125 Then
                           tbpBotPose.OrientationUncertainty += 25
                       Else
                           tbpBotPose.LocationUncertainty.X = Math.Min(tbpBotPose.LocationUncertainty.X + 10, 95)
                           tbpBotPose.LocationUncertainty.Y = Math.Min(tbpBotPose.LocationUncertainty.Y + 10, 95)
                       End If
                       tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolReturn)
                   End If

                   ' The follow logic runs only when localization succeeded or movement is
                   ' simulated, and never for a Vector robot.
                   If (boolReturn Or boolSimulatedMovement) And
                    Not boolVectorSelected Then  ' boolReturn = Translation successful

                       If boolObjectDetectedViaScan Then

                           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ]]]]]]]]]]]]]]]] subFollow:    Scan Detected - tmcScanDetectedObject   ", tmcScanDetectedObject)

                           ' The scan point doubles as the default, so the result is the clamped
                           ' detection when valid.
                           tmcObstacleImpliedLocation = ftnScanDetectedLocation(tmcScanDetectedObject)

                           intSearchLeftCounter = 0 ' initialize left search counter
                           ' Stops 30 cm short of the detected object.
                           tbpBotPose = ftnDriveToFollowLocation(tmcObstacleImpliedLocation, 30)

                       ElseIf Not boolObjectDetectedViaScan And boolObjectDetectedViaScanPrevious And intSearchLeftCounter < 5 Then
                           ' drive to last known location
                           intSearchLeftCounter += 1

                       ElseIf Not boolObjectDetectedViaScan And boolObjectDetectedViaScanPrevious And intSearchLeftCounter = 5 Then
                           ' The sixth consecutive miss drives to the last known location. The
                           ' five misses before it only wait, because the loop pauses 100 ms each
                           ' pass.
                           intSearchLeftCounter += 1
                           frmDebug.subWriteCoordinate(ftnElapsedTimeS() & "]]]]]]]]]]]]]]]]  subFollow:  Last Known  tmcPreviousDetectedObject   ", tmcPreviousDetectedObject)
                           timeOfFollowObjectDetection = Now ' reset timer will eventually call a search when elapsed time exceeds parameter
                           trvTarget.sngRange_i = 0
                           ' Clearing the flag stops this branch from repeating, so later misses
                           ' fall through to the Azure search or the turn search.
                           boolObjectDetectedViaScanPrevious = False
                           ' A stop distance of 0 drives onto the last known spot itself.
                           tbpBotPose = ftnDriveToFollowLocation(tmcPreviousDetectedObject, 0)

                       Else


                           ' Azure is asked only within 5 s of the last detection; after that,
                           ' turn searching takes over.
                           If boolEnableAzure And (Now - timeOfFollowObjectDetection).TotalSeconds < 5 Then  ' if obstacle not detected, see if Azure finds a person

                               subWait_ms(150)

                               trvTarget.sngRange_i = 0
                               ' The robot stops before the photo so the image is not blurred by
                               ' motion.
                               Call ftnBotStop(tbpBotPose, intPowerStopped)
                               frmDebug.subWriteLogs(" ]]]]]]]]]]]]]]]] subFollow: Searching using Azure ")


                               sngPersonAngle = Await ftnAzureFindPerson()
                               ' The value 999 means no person was found, so the pass ends without
                               ' searching.
                               If sngPersonAngle = 999 Then
                                   GoTo EndOfLoop   ' don't waste time with search due to possible error if searching too fast.
                               Else
                                   ' The person is placed 36 cm along the bearing. If that cell is
                                   ' within 10 cm of a wall (squared distance under 100) or
                                   ' occupied, the person is placed 70 cm out instead.
                                   Dim tbpAzurePose As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpBotPose, sngPersonAngle, 36)
                                   Dim tmcAzureObstacleLoc = ftnCheckMapArrayLimits(tbpAzurePose)
                                   If intDistanceFromWallSquaredArray_i2(intBestParticle, tmcAzureObstacleLoc.X, tmcAzureObstacleLoc.Y) < 100 Or
                                       boolOccupiedCell(intBestParticle, tmcAzureObstacleLoc.X, tmcAzureObstacleLoc.Y) Then
                                       tbpAzurePose = ftnLocationFromEstimatedPose(tbpBotPose, sngPersonAngle, 70)
                                       tmcAzureObstacleLoc = ftnCheckMapArrayLimits(tbpAzurePose)

                                   End If
                                   timeOfFollowObjectDetection = Now
                                   tbpBotPose = ftnDriveToFollowLocation(tmcAzureObstacleLoc, 0)
                                   GoTo EndOfLoop
                               End If
                           Else
                               trvTarget.sngRange_i = 0

                               ' Turns for a visual search only while fewer than four turns have
                               ' been counted.
                               If intSearchCounter < 4 Then
                                   frmDebug.subWriteLogs(" ]]]]]]]]]]]]]]]] subFollow: Search Left ")
                                   timeOfFollowObjectDetection = Now ' reset timer will eventually call a search when elapsed time exceeds parameter
                                   Call subTurnForVisualSearch(intSearchCounter, 36)
                               End If
                               GoTo EndOfLoop
                           End If

                       End If

                   Else
                       ' Translation failed, Look for a person
                       If boolEnableAzure And Not tmiMoveInfo.boolBotIsMoving And
                       Not boolDrivingToDestination Then  ' if obstacle not detected, see if Azure finds a person
                           ' The robot is not moving here, so a photo can be taken.
                           frmDebug.subWriteLogs(" ]]]]]]]]]]]]]]]] subFollow:  Search using Azure ")
                           subWait_ms(250) ' let video catch up


                           Dim sngPersonAngle2 As Single = Await ftnAzureFindPerson()

                           ' A sighting resets the turn search and refreshes the detection timer.
                           If sngPersonAngle2 <> 999 Then
                               intSearchCounter = 0 ' interize left search counter
                               subSpeak("play phrase 'I see someone'")

                               Dim tbpAzurePose As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpBotPose, sngPersonAngle2, 36)
                               Dim tmcAzureObstacleLoc = ftnCheckMapArrayLimits(tbpAzurePose)
                               ' Here the nearer 36 cm point is rejected when it lies within the
                               ' robot's radius plus 2 cm of a wall. For example, with radius 18
                               ' any wall closer than 20 cm switches to 70 cm.
                               If Math.Sqrt(intDistanceFromWallSquaredArray_i2(intBestParticle, tmcAzureObstacleLoc.X, tmcAzureObstacleLoc.Y)) < sngBotRadius_i + 2 Then
                                   tbpAzurePose = ftnLocationFromEstimatedPose(tbpBotPose, sngPersonAngle2, 70)
                                   tmcAzureObstacleLoc = ftnCheckMapArrayLimits(tbpAzurePose)
                               End If
                               timeOfFollowObjectDetection = Now
                               tbpBotPose = ftnDriveToFollowLocation(tmcAzureObstacleLoc, 0)
                               GoTo EndOfLoop
                           End If

                           ' Turn searching starts only after 5 s without a sighting or
                           ' translation.
                           If (Now - timeOfFollowObjectDetection).TotalSeconds > 5 Then
                               ' time between found object or last translation exceeds 5 seconds 
                               If intSearchCounter < 4 Then
                                   frmDebug.subWriteLogs(" ]]]]]]]]]]]]]]]] subFollow: Search Left ")
                                   timeOfFollowObjectDetection = Now ' reset timer will eventually call a search when elapsed time exceeds parameter
                                   Call subTurnForVisualSearch(intSearchCounter, 36)
                               End If
                               GoTo EndOfLoop
                           End If

                       ElseIf tmiMoveInfo.boolBotIsMoving Then
                           ' Motion counts as activity: it keeps the 120 s timeout from expiring
                           ' and resets the turn search.
                           timeOfFollowObjectDetection = Now
                           intSearchCounter = 0 ' intialize left serach couner
                       End If
                   End If

' Every branch that jumps here still pauses before the next pass.
EndOfLoop:

                   subWait_ms(delay_ms)

               End While

               ' Logs the timeout, stop and battery tests so the log shows which condition ended
               ' the loop.
               frmDebug.subWriteLogs(ftnElapsedTimeS() & " ]]]]]]]]]]]]]]]] subFollow :  End " & ((Now - timeOfFollowObjectDetection).TotalSeconds < 120) &
                   ": " & boolStop & ": " & (sngBotBatteryVoltage > sngDockTriggerBot And
                   Int(ftnLaptopBatteryLifePercent() * 100) > intDockTriggerPC))

               subRestoreModesAndSpeeds()

               ' boolStop is captured before it is set, so the spoken reason can tell a user stop
               ' from the other endings.
               Dim boolStopCommanded As Boolean = boolStop
               boolStop = True

               ' Only the first matching reason is spoken, checked in order: stop, robot battery,
               ' laptop battery, then timeout.
               If boolStopCommanded Then
                   Call subSpeak("play phrase  'stop commanded'")
               ElseIf Not sngBotBatteryVoltage > sngDockTriggerBot Then
                   Call subSpeak("play phrase  'battery is low'")
               ElseIf Not Int(ftnLaptopBatteryLifePercent() * 100) > intDockTriggerPC Then
                   Call subSpeak("play phrase  'laptop battery is low'")
               ElseIf (Now - timeOfFollowObjectDetection).TotalSeconds >= 120 Then
                   Call subSpeak("play phrase  'timeout'")
               End If


               Call subSpeak("play phrase  'I am exiting follow mode'")
               ' Clearing the flag lets a later call start a new follow session.
               boolFollowMode = False

           Catch ex As Exception
               ' An exception still restores modes and speeds, sets the stop flag and leaves
               ' follow mode, so the robot is not left in follow mode.
               frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subFollow :  " & ex.ToString)
               subRestoreModesAndSpeeds()
               boolStop = True
               Call subSpeak("play phraseA  'I am exiting follow mode'")
               boolFollowMode = False
           End Try
       End If
   End Sub ' subFollow()

   ' returns angle to person but 999 if not available
   Async Function ftnAzureFindPerson() As Task(Of Single)
       Const strProcedure As String = NameOf(ftnAzureFindPerson)


       Dim sngPersonAngle As Single
       Dim VCs() As typeVisualClassifier

       Dim intNumResults As Integer

       Dim intPixelX As Integer

       Try
           ' The value 999 is the no-person result, returned when Azure is disabled, nothing
           ' matches, or an error occurs.
           sngPersonAngle = 999 ' initialize as no person found
           If boolEnableAzure Then
               ' AZURE TO TEST IF FOUND OBJECT IS KNOWN
               ' test for people 
               Call frmVideo.subTakePhoto()

               ' Analyzes the photo just captured by subTakePhoto, so the photo must be saved
               ' before this request.
               VCs = Await ftnMakeObjectsAnalysisRequest("./WebCamCapture.jpg")
               If VCs.Count <> 0 Then

                   VCs = ftnSortVC(VCs)
                   ' Looks at no more than the first ten results after sorting. For example, 3
                   ' results check indices 0 to 2, and 15 results check 0 to 9.
                   intNumResults = Math.Min(VCs.Count - 1, 9)

                   For intIndex = 0 To intNumResults
                       ' Takes the first result above 0.65 confidence whose name is person, man or
                       ' woman.
                       If VCs(intIndex).dblConfidence > 0.65 And
                               (VCs(intIndex).strName = "person" Or
                               VCs(intIndex).strName = "man" Or
                               VCs(intIndex).strName = "woman") Then

                           ' The horizontal center of the bounding box is converted to a bearing
                           ' in degrees.
                           intPixelX = CInt(VCs(intIndex).rect.X + VCs(intIndex).rect.Width / 2)
                           sngPersonAngle = ftnPixelX_ToDegrees(intPixelX)
                           frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAzureFindPerson : Person Found @ " & sngPersonAngle & " degrees")
                           Exit For
                       End If
                   Next
               Else
                   frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAzureFindPerson : Person not Found ")
               End If
           End If
           Return sngPersonAngle
       Catch ex As Exception
           frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnAzureFindPerson :  " & ex.ToString)
           ' Errors return the no-person value.
           Return "999"
       End Try
   End Function ' ftnAzureFindPerson()
End Module
