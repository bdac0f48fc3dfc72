' Works out the robot's map pose from visual landmarks reported by an external image recognizer.
' The top-level function starts recognition, pulls recognized-object strings until a time, count
' or stop limit is hit, and averages every pose that passes its checks into one estimate that is
' then validated against the reference pose. For each string, the code decodes the name, pixel,
' distance and rotation fields, finds the matching entry in tlmLandMarkArray, and gets the bearing
' from the bot to the landmark. It then sweeps the candidate headings allowed by the reference
' pose's orientation uncertainty to get a position, an orientation and their uncertainties. Shared
' module state (boolStop, boolShutDown, strStatusDriving and the landmark array counters) is read
' and updated along the way.
#Region "Imports"

#End Region

Module modLocalizeVisualLMs

    ' ################################################################################################################################################
    ' ##### Visual LM Localization:  Top level function which calls all the others.
    ' ################################################################################################################################################
    Public Function ftnLocalizeUsingVisualLMsTop(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpReferencePose As typeBotPose, ByRef boolGoodVisualDLocalization As Boolean) As typeBotPose
        '  Returns bot's location on the map.
        Dim tbpAvgPose As typeBotPose
        ' The estimated pose is the fallback result, so a stop request returns it unchanged and
        ' leaves the localization flag as the caller passed it.
        tbpAvgPose = tbpEstimatedPose
        If boolStop Then Return tbpAvgPose

        ' The flag starts true so that only ftnValidatePose or a zero valid count can clear it
        ' further down.
        boolGoodVisualDLocalization = True
        ' #################################################################################
        ' ########   Use Image Recognition to find Landmarks to determine pose.  
        ' #################################################################################
        Dim strInitialStatusDriving As String
        strInitialStatusDriving = strStatusDriving & ": "
        Dim intValidRecognitions As Integer = 0
        Dim intTotalRecognitions As Integer = 0

        ' Both counters are passed ByRef, so after this call they hold the valid and total
        ' landmark recognitions used in the log and status text below.
        tbpAvgPose = ftnGetPoseUsingLmRecognition(tbpEstimatedPose, tbpReferencePose, intValidRecognitions, intTotalRecognitions)
        ' The pose is validated a second time here, with the caller's flag as the output; the
        ' inner function validates too but throws away its own flag.
        tbpAvgPose = ftnValidatePose(tbpAvgPose, tbpReferencePose, intBestParticle, boolGoodVisualDLocalization) ' Make sure location is valid.

        frmDebug.subWriteLogs("  ")
        frmDebug.subWriteLogs("  ")
        frmDebug.subWriteLogs(" ##################################### ")
        frmDebug.subWriteLogs("  Completed Image Localization.  Valid  = " & intValidRecognitions & ", Total = " & intTotalRecognitions)
        frmDebug.subWritePose(ftnElapsedTimeS() & "       Pose Derived From LM Recognition:", tbpAvgPose)

        ' The status text is rebuilt from the snapshot taken before recognition, so earlier
        ' "Searching" or per-landmark text from the inner loop is replaced.
        strStatusDriving = strInitialStatusDriving & " LMs= " & intValidRecognitions & "/" & intTotalRecognitions
        ' A pose that passed validation still counts as a bad localization when no landmark gave a
        ' valid pose; a flag that ftnValidatePose already cleared is left false.
        If boolGoodVisualDLocalization = True Then boolGoodVisualDLocalization = (intValidRecognitions > 0)

        Return tbpAvgPose

    End Function


    ''' <summary>
    ''' Collects landmark sightings for a time-limited period and averages the good poses, starting
    ''' from the estimated pose. Recognition runs only while the bot is stationary; if it is moving,
    ''' the estimated pose goes straight to validation.
    ''' </summary>
    Private Function ftnGetPoseUsingLmRecognition(ByVal tbpEstimatedPose As typeBotPose, tbpReferencePose As typeBotPose,
                                                  ByRef intValidRecognitions As Integer, ByRef intTotalRecognitions As Integer) As typeBotPose
        '  Returns bot's estimated location based on where it "thinks" it is oriented toward landmark(s).
        Dim strImageRecognized As String
        Dim tbpInitialPose As typeBotPose
        Dim tbpCumulativePose As typeBotPose
        Dim boolGoodVisualDLocalization As Boolean = True
        Dim intBotOutOfLMValidRegion As Integer = 0
        Dim intDistanceOutOfRange As Integer = 0
        Dim intAngleOutOfRange As Integer = 0
        Dim strInitialStatusDriving As String
        Dim tbpCurrentPose As typeBotPose

        Try
            ' Assigned first so that a disabled recognizer or an exception returns the estimated
            ' pose.
            ftnGetPoseUsingLmRecognition = tbpEstimatedPose
            '  We'll use only the initial pose to determine whether we're looking at landmarks.
            If boolEnableRcc = False Then Return ftnGetPoseUsingLmRecognition

            strImageRecognized = ""
            tbpInitialPose = tbpEstimatedPose

            tbpCumulativePose = tbpInitialPose
            boolGoodVisualDLocalization = False
            Dim boolGoodParticle As Boolean = True
            intBotOutOfLMValidRegion = 0
            intDistanceOutOfRange = 0
            intAngleOutOfRange = 0
            strInitialStatusDriving = strStatusDriving

            ' Images are only taken while the bot is not moving, because each pose is derived from
            ' a single fixed reference pose.
            If Not tmiMoveInfo.boolBotIsMoving Then
                Call subStartImageRecognition()
                strStatusDriving = strInitialStatusDriving & "  LMs= Searching ..."
                Dim sngMaxTimeToTryLMGet As Single = sngLocalizationTime
                ' The overall deadline is sngLocalizationTime seconds, but the loop deadline is
                ' sngLocalizationTime × 300 ms, i.e. 30% of it: with 10 s the loop stops after
                ' about 3 s.
                Dim datEndTime As Date = Now.AddSeconds(sngMaxTimeToTryLMGet)
                Dim datLoopEndTime As Date = Now.AddMilliseconds((sngMaxTimeToTryLMGet * 300))

                ' The loop also ends after 15 valid recognitions, or on disconnect, stop or
                ' shutdown. In this loop, intValidRecognitions is passed only to ftnFindAvgPose,
                ' so that call decides whether the 15 cap is reached.
                Do While boolEnableRcc = True And booRccConnected = True And Now < datEndTime And intValidRecognitions < 15 And boolStop = False And boolShutDown = False And Now < datLoopEndTime
                    '  We'll try looking at Landmarks as long as we have time.
                    boolGoodVisualDLocalization = False
                    strImageRecognized = ftnGetNextObject()
                    ' ######################################
                    ' #### Find Landmark in image:
                    ' ######################################
                    If strImageRecognized <> "" Then
                        If boolDebugLM Then frmDebug.subWriteLogs(" ftnGetPoseUsingLmRecognition :  strObjectRecognized = " & strImageRecognized)
                        ' The counters are ByRef, so each call adds to the totals and to the
                        ' per-cause rejection counts, which are used here only through
                        ' intTotalRecognitions.
                        tbpCurrentPose = ftnFindPoseFromLM(strImageRecognized, boolGoodVisualDLocalization, tbpReferencePose, intTotalRecognitions, intBotOutOfLMValidRegion, intDistanceOutOfRange, intAngleOutOfRange)

                        If boolGoodVisualDLocalization = True Then
                            ' The running average is seeded with the initial estimated pose, so
                            ' the estimate always feeds into the result together with every good
                            ' landmark pose.
                            tbpCumulativePose = ftnFindAvgPose(tbpCumulativePose, tbpCurrentPose, intBestParticle, intValidRecognitions)
                        End If
                        ' Removes the word "object" so the status line shows only the landmark
                        ' name and its numbers.
                        If InStr(strImageRecognized, "object") <> 0 Then strImageRecognized = strImageRecognized.Replace("object", "")
                        strStatusDriving = strInitialStatusDriving & " LMs= (" & intValidRecognitions & "/" & intTotalRecognitions & ") " & strImageRecognized
                    End If
                Loop

                ' The final count is written only while recognition is still enabled; otherwise
                ' the last status from the loop stays.
                If boolEnableRcc Then
                    strStatusDriving = strInitialStatusDriving & " LMs= " & intValidRecognitions & "/" & intTotalRecognitions & " ; "
                End If

                Call subEndImageRecognition()
            End If

            ' The validity result of this call lands in boolGoodParticle, which is not read again;
            ' the caller validates once more with its own flag.
            ftnGetPoseUsingLmRecognition = ftnValidatePose(tbpCumulativePose, tbpReferencePose, intBestParticle, boolGoodParticle)
        Catch ex As Exception
            ' On an exception the function returns the last value assigned to it, normally the
            ' estimated pose.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetPoseUsingLmRecognition :  " & ex.ToString())
        End Try

        Return ftnGetPoseUsingLmRecognition

    End Function


    ''' <summary>
    ''' Turns one recognition string into a pose and reports through boolValidLocation whether it
    ''' passed. The failure counters are increased only for a known landmark, depending on which
    ''' check it failed. The reference pose is returned whenever no valid pose is found.
    ''' </summary>
    Private Function ftnFindPoseFromLM(ByRef strImageRecognized As String, ByRef boolValidLocation As Boolean, tbpReferencePose As typeBotPose, ByRef intTotalRecognitions As Integer,
                                       ByRef intBotOutOfLMValidRegion As Integer, ByRef intDistanceOutOfRange As Integer, ByRef intAngleOutOfRange As Integer) As typeBotPose

        Dim tlmLandMark As typeLandMark
        Dim tirLandMark As typeImageRecognized
        Dim sngRelativeLandMarkBearing As Single
        Dim tbpBotPoseFromLMString As typeBotPose

        Try
            ' Default result for unknown landmarks, failed checks and exceptions.
            ftnFindPoseFromLM = tbpReferencePose
            ' tirLandMark.intNumber starts at 0 after decoding and is passed ByRef to
            ' ftnGetLandMarkDetails, which leaves it at the array index where the search stopped;
            ' the array counter updates below use that index.
            tirLandMark = ftnDecodeRecognitionString(strImageRecognized, True)
            '  Get the landmark information.
            tlmLandMark = ftnGetLandMarkDetails(tirLandMark.Name, tirLandMark.intNumber)
            ' ######################################
            ' #### STEP: Find Angle to LandMark:
            ' ######################################
            sngRelativeLandMarkBearing = ftnRelativeLandMarkBearing(tirLandMark)
            ' ######################################

            If tlmLandMark.LandMarkName = tirLandMark.Name And tirLandMark.Name <> "" Then tlmLandMarkArray(tirLandMark.intNumber).LandMarkRecognized += 1
            ' Cleared before any check so that only a successful ftnPoseFromLM can set it.
            boolValidLocation = False
            If boolDebugLM Then
                frmDebug.subWriteLogs("  Localizing: " & strImageRecognized & ":  " & strImageRecognized)
                frmDebug.subWriteLogs("  Localizing: " & intTotalRecognitions & ":   LM = " & tirLandMark.Name & " Range = " & tirLandMark.sngDistanceFromBotCenter_i & " x = " & tirLandMark.intPixelX)
            End If

            ' The lookup returns the last array entry when no name matches, so comparing names is
            ' what detects an unknown landmark; the name "Null" from a failed decode takes this
            ' path unless an entry is named that.
            If tlmLandMark.LandMarkName = tirLandMark.Name And tirLandMark.Name <> "" Then
                ' #####################################
                ' #### CHECK #3:  Ensure bot's location is within the valid region around the LM.
                ' #####################################
                intTotalRecognitions = intTotalRecognitions + 1
                ' The region check uses the reference pose, not the pose derived from this
                ' sighting.
                If Not ftnPoseWithinLMValidRegion(tbpReferencePose, tlmLandMark) Then
                    intBotOutOfLMValidRegion = intBotOutOfLMValidRegion + 1
                    boolValidLocation = False
                    If boolDebugLM Then
                        frmDebug.subWriteLogs(" - - - - - - - -  - -   - - - -  Bot location outside of Land Mark Validity Region")
                    End If
                Else
                    ' ######################################
                    ' #### STEP: Get Pose from LM :
                    ' ######################################
                    tbpBotPoseFromLMString = ftnPoseFromLM(tlmLandMark, tirLandMark, boolValidLocation, tbpReferencePose)
                    ' On failure the cause is classified next. The distance test compares the map
                    ' distance from the reference location to the landmark with the measured range
                    ' (before the height correction, which is applied to a copy). The limit is the
                    ' length of the location uncertainty vector: uncertainty (3,4) gives a 5 inch
                    ' limit, so a 40 inch map distance against a 47 inch reading counts as out of
                    ' range.
                    If boolValidLocation Then
                        ftnFindPoseFromLM = tbpBotPoseFromLMString
                        tlmLandMarkArray(tirLandMark.intNumber).LandMarkValid += 1
                        If boolDebugLM Then frmDebug.subWritePose("- - - - - - - - Pose From LM: ", tbpBotPoseFromLMString)
                    ElseIf Math.Abs(ftnDistanceBetweenLocations_i(tbpReferencePose.Location, tlmLandMark.LandMarkLocation) - tirLandMark.sngDistanceFromBotCenter_i) > Math.Sqrt(tbpReferencePose.LocationUncertainty.X ^ 2 + tbpReferencePose.LocationUncertainty.Y ^ 2) Then
                        ' Ensures that the distance from the landmark is equal to the distance estimated by the RCC.
                        intDistanceOutOfRange = intDistanceOutOfRange + 1
                        If boolDebugLM Then
                            frmDebug.subWriteLogs(" - - - - - - - -  - -   - - - -  Range invalid for this Land Mark")
                        End If
                    ElseIf Not ftnBotToLMAngleCheck(tlmLandMark, sngRelativeLandMarkBearing) Then
                        ' Reached only when the range was consistent, so a failure here is counted
                        ' against the bearing check.
                        intAngleOutOfRange = intAngleOutOfRange + 1
                        If boolDebugLM Then
                            frmDebug.subWriteLogs(" - - - - - - - -  - -   - - - -  Bot orientation invalid for this Land Mark")
                        End If
                    Else
                        If boolDebugLM Then
                            frmDebug.subWriteLogs(" - - - - - - - -  - -   - - - -  No location determined")
                        End If
                    End If
                End If
            Else
                If boolDebugLM Then
                    frmDebug.subWriteLogs(" - - - - - - - -  - -   - - - -  Unknown LM")
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnFindPoseFromLM :  " & ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Parses one recognizer string into a typeImageRecognized. Any string that cannot be parsed
    ''' leaves Name = "Null", and exceptions return whatever fields were already filled. Distances
    ''' arrive in cm and are returned in inches.
    ''' </summary>
    Function ftnDecodeRecognitionString(ByVal strImageRecognized As String, ByVal boolAddCameraOffsets As Boolean) As typeImageRecognized
        '   OLD syntax = "person Name <4 digit value./>"
        '   TEST syntax = "object "A5" 0.5703125 0.084026335 80 1 (2 43 120 104) object 299.0053% Rotation -40"
        '   New syntax = "object "A5" x y PixelX PixelY Distance Rotation angle"
        '   where x and y are the confidences, PixelX and Pixel Y are the image ccordinates, and distance is in CM.

        Dim tirImageRecognizedFromString As typeImageRecognized
        Dim strWords1() As String
        Dim strWords2() As String

        tirImageRecognizedFromString.Name = "Null"
        tirImageRecognizedFromString.intNumber = 0
        Try
            '  This ensures all of the words and their suffixes will be split into the strWords array.
            strImageRecognized = strImageRecognized & "  Null  Null" & vbCr
            '  Note:  strWords(0) is "object ", strWords(1) is the LM name.

            '  Get LM name:
            ' =================================================================
            strWords1 = strImageRecognized.Split(vbCr)
            ' Without a quoted name the string is not a landmark report and the name stays "Null".
            If InStr(strWords1(0), """") <> 0 Then
                ' ==============================================================================
                ' Separate the LM name from the rest of the string.
                ' ==============================================================================
                strWords1 = strWords1(0).Split("""")
                ' Splitting on quotes gives "object ", the name, and the rest. The rest starts
                ' with a space, so its tokens are "", x, y, PixelX, PixelY, Distance, "Rotation",
                ' angle, followed by the appended Null padding.
                If UBound(strWords1) >= 2 Then
                    ' ==============================================================================
                    ' Separate the values in the remaining string.
                    ' ==============================================================================
                    strWords2 = strWords1(2).Split(" ")
                    ' Index 5 (distance) must exist before any numeric field is read; Val of a
                    ' padding "Null" token gives 0.
                    If UBound(strWords2) >= 5 Then
                        ' The prefix must be exactly "object " with one trailing space; any other
                        ' prefix leaves the name "Null" even when the fields parsed.
                        If strWords1(0) = "object " Then
                            tirImageRecognizedFromString.Name = strWords1(1)
                            ' Negative values are clamped to 0 for features, pixel X, pixel Y and
                            ' distance.
                            If Val(strWords2(1)) >= 0 Then
                                tirImageRecognizedFromString.intFeaturesMatched = Int(Val(strWords2(1)))
                            Else
                                tirImageRecognizedFromString.intFeaturesMatched = 0
                            End If
                            If Val(strWords2(3)) >= 0 Then
                                If (boolAddCameraOffsets) Then
                                    ' Shifts pixel X by the camera's mounting angle converted to
                                    ' pixels: an offset of 2 degrees with a 640 pixel width and a
                                    ' 64 degree FOV adds 20 pixels.
                                    tirImageRecognizedFromString.intPixelX = Val(strWords2(3)) + (sngCameraOffsetDegrees * ticCameraResolution.X / sngCameraFOV)
                                Else
                                    tirImageRecognizedFromString.intPixelX = Val(strWords2(3))
                                End If
                            Else
                                tirImageRecognizedFromString.intPixelX = 0
                            End If
                            If Val(strWords2(4)) >= 0 Then
                                tirImageRecognizedFromString.intPixelY = Int(Val(strWords2(4)))         'Not used by EmuCV sensor.
                            Else
                                tirImageRecognizedFromString.intPixelY = 0
                            End If
                            ' The token after the distance can run into a following "object" with
                            ' no space, so the word is blanked out before Val reads the number.
                            If InStr(strWords2(5), "object") <> 0 Then strWords2(5) = strWords2(5).Replace("object", "  ")
                            If Val(strWords2(5)) >= 0 And InStr(strWords2(5), "object") = 0 Then
                                tirImageRecognizedFromString.sngDistanceFromBotCenter_i = Val(strWords2(5))
                            Else
                                tirImageRecognizedFromString.sngDistanceFromBotCenter_i = 0
                            End If
                            ' Converts to inches, then adds the camera offset only when offsets
                            ' were requested and localization is in progress, giving a range
                            ' measured from the bot center.
                            tirImageRecognizedFromString.sngDistanceFromBotCenter_i = ftnCmToInches(tirImageRecognizedFromString.sngDistanceFromBotCenter_i)
                            If boolAddCameraOffsets And boolLocalizationInProgress Then tirImageRecognizedFromString.sngDistanceFromBotCenter_i += sngCameraOffset
                        Else
                            tirImageRecognizedFromString.Name = "Null"
                        End If
                    End If
                    ' 9999 marks a missing rotation field, while an out-of-range parsed angle is
                    ' normalized by ftnConvertTo360.
                    If UBound(strWords2) >= 7 Then
                        If strWords2(6) = "Rotation" Then
                            tirImageRecognizedFromString.sngYRotation = ftnConvertTo360(Val(strWords2(7)))      ' This is the YRotation angle
                        Else
                            tirImageRecognizedFromString.sngYRotation = 9999
                        End If
                    End If
                End If
            Else
                tirImageRecognizedFromString.Name = "Null"
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDecodeRecognitionString :  " & ex.ToString())
        End Try

        ftnDecodeRecognitionString = tirImageRecognizedFromString

    End Function


    ''' <summary>
    ''' Searches tlmLandMarkArray linearly by name, starting at the passed index. The index is ByRef
    ''' and is left where the search ended. If no name matches, or a stop or shutdown interrupts the
    ''' search, the entry at that index is returned, so callers must compare names.
    ''' </summary>
    Function ftnGetLandMarkDetails(ByRef strLandMarkName As String, ByRef intLandMarkNo As Integer) As typeLandMark

        Dim tlmLandMark As typeLandMark
        '  Initialize tlmLandMark with a bad location.
        tlmLandMark.LandMarkLocation.X = -1000
        tlmLandMark.LandMarkLocation.Y = -1000
        tlmLandMark.LandMarkName = ""

        ' The bound is UBound itself, so the last entry is returned without a name check when
        ' nothing earlier matched.
        Do While intLandMarkNo < UBound(tlmLandMarkArray) And strLandMarkName <> tlmLandMarkArray(intLandMarkNo).LandMarkName And boolStop = False And boolShutDown = False
            intLandMarkNo = intLandMarkNo + 1
        Loop

        ftnGetLandMarkDetails = tlmLandMarkArray(intLandMarkNo)
        If boolDebugLM Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "ftnGetLandMarkDetails :  " & intLandMarkNo & ":  " & tlmLandMarkArray(intLandMarkNo).LandMarkName)

    End Function

    ''' <summary>
    ''' Gives the landmark's bearing from the bot center in degrees, using the camera angle and the
    ''' range. The result lies between -90 and 90, with exactly 90 when the forward component is
    ''' near zero.
    ''' </summary>
    Public Function ftnRelativeLandMarkBearing(ByRef tirRecognizedLandmark As typeImageRecognized) As Single
        '  Gets the angle of the landmark relative to the bot's facing.

        Dim sngBearing_deg As Single
        Dim sngOpposite As Single
        Dim sngAdjacent As Single

        Try
            sngBearing_deg = ftnCameraAngleX_degrees(tirRecognizedLandmark)
            ' 0.017453 is pi/180, degrees to radians.
            Dim sngBearing_rad As Single = sngBearing_deg * 0.017453

            ' Splits the range into forward and sideways parts and moves the forward part by the
            ' camera offset. With a 30 degree camera angle, a 20 inch range and a 5 inch offset,
            ' forward = 22.32 and sideways = 10, giving a bearing of about 24.1 degrees instead of
            ' 30.
            sngAdjacent = tirRecognizedLandmark.sngDistanceFromBotCenter_i * Math.Cos(sngBearing_rad) + sngCameraOffset
            sngOpposite = tirRecognizedLandmark.sngDistanceFromBotCenter_i * Math.Sin(sngBearing_rad)

            ' Guards the division; the sign of the sideways part is ignored in this case.
            If Math.Abs(sngAdjacent) < 0.01 Then
                sngBearing_deg = 90
            Else
                sngBearing_deg = Math.Atan(sngOpposite / sngAdjacent) * 57.29578      'Conversion from RAD to DEG
            End If

        Catch ex As Exception
            sngBearing_deg = 0
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnRelativeLandMarkBearing :  " & ex.ToString())
        End Try

        Return sngBearing_deg

    End Function

    ''' <summary>
    ''' Applies the height correction to the range and then runs the heading sweep. tirLandMark is
    ''' ByVal, so the corrected range stays local and the caller's copy keeps the raw range.
    ''' </summary>
    Function ftnPoseFromLM(tlmLandMark As typeLandMark, tirLandMark As typeImageRecognized, ByRef boolValidLocation As Boolean, tbpReferencePose As typeBotPose) As typeBotPose
        '  This function determines the Pose from information about a specific LandMark
        Dim tbpBotPose As typeBotPose

        boolValidLocation = False
        tirLandMark.sngDistanceFromBotCenter_i = ftnRangeCorrectForHeight(tlmLandMark, tirLandMark)

        tbpBotPose = ftnPoseFromLM_Loop(tlmLandMark, tirLandMark, boolValidLocation, tbpReferencePose)

        Return tbpBotPose

    End Function


    ''' <summary>
    ''' Finds the headings, within the reference orientation ± uncertainty, at which the landmark
    ''' sighting puts the bot at an acceptable location. It builds a pose from their span and from
    ''' the bounding box of those locations, then validates it. boolValidLocation is true only if
    ''' some heading passed and the final validation kept it.
    ''' </summary>
    Function ftnPoseFromLM_Loop(tlmLandMark As typeLandMark, tirLandMark As typeImageRecognized, ByRef boolValidLocation As Boolean, tbpReferencePose As typeBotPose) As typeBotPose
        '  This function determines the Pose from information about a specific LandMark
        Dim tbpBotPose As typeBotPose
        Dim intBotMinAngle As Integer
        Dim intBotMaxAngle As Integer
        Dim ticMaxBotLocation As typeMapCoordinate
        ticMaxBotLocation.X = 0
        ticMaxBotLocation.Y = 0
        Dim ticMinBotLocation As typeMapCoordinate
        ' Location bounds start at the reference's upper corner for the minimum and at 0 for the
        ' maximum, so the minimum never exceeds that corner and the maximum never drops below 0.
        ticMinBotLocation.X = tbpReferencePose.Location.X + tbpReferencePose.LocationUncertainty.X
        ticMinBotLocation.Y = tbpReferencePose.Location.Y + tbpReferencePose.LocationUncertainty.Y
        Dim ticCurrentBotLocation As typeMapCoordinate
        Dim sngBotRotation As Single
        Dim intBotRotation As Integer
        Dim intMaxBotRotation As Integer
        ' The sweep starts at orientation minus uncertainty (held in intMaxBotRotation) and ends
        ' at orientation plus uncertainty (held in intBotRotation), both in ±180 form.
        intMaxBotRotation = ftnConvertTo180(tbpReferencePose.Orientation - tbpReferencePose.OrientationUncertainty)
        intBotRotation = ftnConvertTo180(tbpReferencePose.Orientation + tbpReferencePose.OrientationUncertainty)
        ' Handles a range that crosses ±180: for orientation 170 and uncertainty 20, the start is
        ' 150 and the end is -170, which becomes 190, so the sweep covers 150 to 190.
        If intBotRotation < intMaxBotRotation Then intBotRotation = intBotRotation + 360

        ' The min and max headings start at opposite ends of the sweep, so the first passing
        ' heading narrows both.
        intBotMaxAngle = intMaxBotRotation
        intBotMinAngle = intBotRotation

        For intLoop1 As Integer = intMaxBotRotation To intBotRotation
            ' The landmark lies at heading + bearing from the bot, so the bot lies at that
            ' direction + 180 as seen from the landmark.
            sngBotRotation = 180 + intLoop1 + ftnRelativeLandMarkBearing(tirLandMark)
            sngBotRotation = ftnConvertTo360(sngBotRotation)
            ' Projects from the landmark's map position back along that direction by the measured
            ' range to get the bot location for this heading.
            ticCurrentBotLocation = ftnLocationFromLocation(tlmLandMark.LandMarkLocation, sngBotRotation, tirLandMark.sngDistanceFromBotCenter_i)

            If ftnLocationOKForLM(ticCurrentBotLocation, tlmLandMark, tbpReferencePose) Then
                If intLoop1 < intBotMinAngle Then intBotMinAngle = intLoop1
                If intLoop1 > intBotMaxAngle Then intBotMaxAngle = intLoop1
                If ticCurrentBotLocation.X > ticMaxBotLocation.X Then ticMaxBotLocation.X = ticCurrentBotLocation.X
                If ticCurrentBotLocation.Y > ticMaxBotLocation.Y Then ticMaxBotLocation.Y = ticCurrentBotLocation.Y
                If ticCurrentBotLocation.X < ticMinBotLocation.X Then ticMinBotLocation.X = ticCurrentBotLocation.X
                If ticCurrentBotLocation.Y < ticMinBotLocation.Y Then ticMinBotLocation.Y = ticCurrentBotLocation.Y
                boolValidLocation = True
            End If
        Next

        ' Without any passing heading, the reference pose is returned and the flag stays false.
        If boolValidLocation Then
            Dim sngBotOrientation As Single
            Dim sngBotRotation1 As Single
            Dim sngBotRotation2 As Single
            ' Near the 0/360 cut the span is measured in ±180 form, so headings such as 355 and 5
            ' give a span of 10 rather than 350.
            If ftnOrientationPointsRight(tbpReferencePose.Orientation) Then
                ' Used to normalize results when the angle is near the 0 <= angle < 360 cut-off angle.
                sngBotRotation1 = ftnConvertTo180(intBotMaxAngle)
                sngBotRotation2 = ftnConvertTo180(intBotMinAngle)
                tbpBotPose.OrientationUncertainty = Math.Abs(ftnConvertTo180(sngBotRotation1 - sngBotRotation2)) \ 2
            Else
                tbpBotPose.OrientationUncertainty = Math.Abs(intBotMaxAngle - intBotMinAngle) \ 2
            End If
            ' Orientation is the middle of the passing headings: headings 160 to 184 give
            ' uncertainty 12 and orientation 172. The cap of 20 below is applied after this, so it
            ' does not move the orientation.
            sngBotOrientation = intBotMinAngle + tbpBotPose.OrientationUncertainty
            tbpBotPose.Orientation = ftnConvertTo360(sngBotOrientation)
            If tbpBotPose.OrientationUncertainty > 20 Then tbpBotPose.OrientationUncertainty = 20
            ' #####################################
            ' #### STEP:  Use max and min bot x and y to determine bot location
            ' #####################################
            tbpBotPose.LocationUncertainty.X = (ticMaxBotLocation.X - ticMinBotLocation.X) \ 2
            ' Location uncertainty is half the bounding box of the passing locations, using
            ' integer division, before ftnMinPoseUncertainty applies its minimum.
            tbpBotPose.LocationUncertainty.Y = (ticMaxBotLocation.Y - ticMinBotLocation.Y) \ 2
            '  Ensure that the location uncertainty is not zero.
            tbpBotPose = ftnMinPoseUncertainty(tbpBotPose)
            ' The final location is recomputed from the single middle orientation, with the same
            ' landmark-to-bot direction as in the sweep, rather than taken from the centre of the
            ' bounding box.
            sngBotRotation = 180
            sngBotOrientation = ftnConvertTo360(tbpBotPose.Orientation) + ftnRelativeLandMarkBearing(tirLandMark)
            sngBotRotation = sngBotRotation + ftnConvertTo360(sngBotOrientation)
            sngBotRotation = ftnConvertTo360(sngBotRotation)
            tbpBotPose.Location = ftnLocationFromLocation(tlmLandMark.LandMarkLocation, sngBotRotation, tirLandMark.sngDistanceFromBotCenter_i)
            ' Validation against the reference pose can still clear boolValidLocation after a
            ' successful sweep.
            tbpBotPose = ftnValidatePose(tbpBotPose, tbpReferencePose, intBestParticle, boolValidLocation)
        Else
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnPoseFromLM_Loop :  no boolValidLocation Min/Max " & intBotMinAngle & "/" & intBotMaxAngle)
            ' The reference pose is returned with the flag left false, so callers fall back to it.
            tbpBotPose = tbpReferencePose
        End If

        Return tbpBotPose


    End Function


End Module
