' Draws the robot's status and its detected objects onto the current camera frame, and uses the
' same detected objects to correct the robot's estimated pose. subTextAndGraphics refreshes the
' module-level objRecognizedObjects from avrVector.World.Objects. Both
' ftnObjectDistanceFromCamera_cm and ftnLocalizeUsingVectorObjects then index into that snapshot,
' so the drawing routine must have run for localization to see current objects. Each visible
' object's range comes from its bounding-box height and camera angles; combined with the current
' tbpBotPose, it yields a pose that is averaged into tbpBotPose. boolLocalizationInProgress links
' the two halves: localization sets it, and the overlay shows "Localize" while it is set.
Imports TorreRio.modPublicDeclarations
Imports TorreRio.modUtilities
Imports Anki.Vector
Imports Anki.Vector.ExternalInterface
Imports Anki.Vector.Objects
Imports Emgu.CV.Structure

Partial Public Module modIF_Vector

    ''' <summary>
    ''' Any exception is logged, and the frame keeps whatever was drawn before the failure.
    ''' </summary>
    Public Sub subTextAndGraphics()
        Dim sngTravelDistance As Single
        Dim intObjectCtr As Integer
        Dim rectObjectRect As Rectangle
        Try
            ' Place text and graphics in the picturebox and image:
            sngTravelDistance = ftnGetVectorRange_mm()
            ' The range reading is in millimetres; dividing by 25.4 stores inches in the first
            ' scan slot, e.g. 254 mm becomes 10.
            trvScanVectors(0).sngRange_i = sngTravelDistance / 25.4

            ' Dividing by 10 shows centimetres with no decimals, e.g. 254 mm shows as 25. Each
            ' label is drawn twice, white then black offset by a few pixels, so the text stays
            ' legible on light or dark backgrounds.
            imgCurrentFrame.Draw("Proximity = " & (sngTravelDistance / 10).ToString("N0"), emcuFont, New Point(5, 25), New Bgr(Color.White))
            imgCurrentFrame.Draw("Proximity = " & (sngTravelDistance / 10).ToString("N0"), emcuFont, New Point(7, 28), New Bgr(Color.Black))

            ' Only the first true condition is shown, so this order is the priority: charging
            ' outranks on-charger, then localization, and so on down to cliff detection. Pathing
            ' and Carrying are suppressed while tmiMoveInfo says the bot is moving.
            If avrVector.Status.IsCharging Then
                imgCurrentFrame.Draw("Charging", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Charging", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsOnCharger Then
                imgCurrentFrame.Draw("On Charger", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("On Charger", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf boolLocalizationInProgress Then
                imgCurrentFrame.Draw("Localize", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Localize", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsPathing And Not tmiMoveInfo.boolBotIsMoving Then
                imgCurrentFrame.Draw("Pathing", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Pathing", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsCarryingBlock And Not tmiMoveInfo.boolBotIsMoving Then
                imgCurrentFrame.Draw("Carrying", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Carrying", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsButtonPressed Then
                imgCurrentFrame.Draw("Button Pressed", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Button Pressed", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsPickedUp Then
                imgCurrentFrame.Draw("Picked Up", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Picked Up", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsFalling Then
                imgCurrentFrame.Draw("Falling", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Falling", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsAnimating Then
                imgCurrentFrame.Draw("Animating", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Animating", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsBeingHeld Then
                imgCurrentFrame.Draw("Held", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Held", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            ElseIf avrVector.Status.IsCliffDetected Then
                imgCurrentFrame.Draw("Cliff Detected", emcuFont, New Point(400, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw("Cliff Detected", emcuFont, New Point(403, 28), New Bgr(Color.Black))
            Else
                ' With no status to report, the planned move type is shown instead, at x = 500
                ' rather than 400.
                imgCurrentFrame.Draw(tmiMoveInfo.tomTypeOfMove.ToString(), emcuFont, New Point(500, 25), New Bgr(Color.White))
                imgCurrentFrame.Draw(tmiMoveInfo.tomTypeOfMove.ToString(), emcuFont, New Point(503, 28), New Bgr(Color.Black))
            End If

            ' Stored in the module field rather than a local because
            ' ftnObjectDistanceFromCamera_cm and ftnLocalizeUsingVectorObjects read objects from
            ' it by index.
            objRecognizedObjects = avrVector.World.Objects
            If objRecognizedObjects IsNot Nothing Then

                If objRecognizedObjects.Count > 0 Then

                    For intObjectCtr = 0 To objRecognizedObjects.Count - 1

                        ' Only objects currently in view are outlined, since the rectangle used is
                        ' the last one seen in an image.
                        If objRecognizedObjects(intObjectCtr).IsVisible Then

                            rectObjectRect.Height = objRecognizedObjects(intObjectCtr).LastImageRect.Height
                            rectObjectRect.Width = objRecognizedObjects(intObjectCtr).LastImageRect.Width
                            rectObjectRect.X = objRecognizedObjects(intObjectCtr).LastImageRect.X
                            rectObjectRect.Y = objRecognizedObjects(intObjectCtr).LastImageRect.Y

                            ' A thick white outline under a thin black one gives the same two-tone
                            ' effect as the text.
                            imgCurrentFrame.Draw(rectObjectRect, New Bgr(Color.White), 2)
                            imgCurrentFrame.Draw(rectObjectRect, New Bgr(Color.Black), 1)

                            ' The name goes above the box when its top is more than 55 px down.
                            ' Otherwise it is drawn 30 px below the box top, e.g. Y = 40 puts the
                            ' name at 70. The "Custom Cube " prefix is removed to shorten the
                            ' label.
                            If (objRecognizedObjects(intObjectCtr).LastImageRect.Y > 55) Then
                                imgCurrentFrame.Draw(objRecognizedObjects(intObjectCtr).ObjectTypeName.Replace("Custom Cube ", ""), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 5, objRecognizedObjects(intObjectCtr).LastImageRect.Y - 5), New Bgr(Color.White))
                                imgCurrentFrame.Draw(objRecognizedObjects(intObjectCtr).ObjectTypeName.Replace("Custom Cube ", ""), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 7, objRecognizedObjects(intObjectCtr).LastImageRect.Y - 3), New Bgr(Color.Black))
                            Else
                                imgCurrentFrame.Draw(objRecognizedObjects(intObjectCtr).ObjectTypeName.Replace("Custom Cube ", ""), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 5, objRecognizedObjects(intObjectCtr).LastImageRect.Y + 30), New Bgr(Color.White))
                                imgCurrentFrame.Draw(objRecognizedObjects(intObjectCtr).ObjectTypeName.Replace("Custom Cube ", ""), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 7, objRecognizedObjects(intObjectCtr).LastImageRect.Y + 32), New Bgr(Color.Black))
                            End If
                            ' The distance goes 30 px below the box unless the box bottom less 2
                            ' px reaches 330. In that case it is drawn at the bottom edge; e.g. Y
                            ' = 300 and Height = 40 give 338, so the edge position is used. The
                            ' distance is recomputed for each of the two draw calls.
                            If (objRecognizedObjects(intObjectCtr).LastImageRect.Y + objRecognizedObjects(intObjectCtr).LastImageRect.Height - 2) < 330 Then
                                imgCurrentFrame.Draw(ftnObjectDistanceFromCamera_cm(intObjectCtr).ToString("N0"), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 5, objRecognizedObjects(intObjectCtr).LastImageRect.Y + objRecognizedObjects(intObjectCtr).LastImageRect.Height + 30), New Bgr(Color.White))
                                imgCurrentFrame.Draw(ftnObjectDistanceFromCamera_cm(intObjectCtr).ToString("N0"), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 7, objRecognizedObjects(intObjectCtr).LastImageRect.Y + objRecognizedObjects(intObjectCtr).LastImageRect.Height + 32), New Bgr(Color.Black))
                            Else
                                imgCurrentFrame.Draw(ftnObjectDistanceFromCamera_cm(intObjectCtr).ToString("N0"), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 5, objRecognizedObjects(intObjectCtr).LastImageRect.Y + objRecognizedObjects(intObjectCtr).LastImageRect.Height - 2), New Bgr(Color.White))
                                imgCurrentFrame.Draw(ftnObjectDistanceFromCamera_cm(intObjectCtr).ToString("N0"), emcuFont, New Point(objRecognizedObjects(intObjectCtr).LastImageRect.X + 7, objRecognizedObjects(intObjectCtr).LastImageRect.Y + objRecognizedObjects(intObjectCtr).LastImageRect.Height), New Bgr(Color.Black))
                            End If

                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subTextAndGraphics :  " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Localizes twice with a 500 ms pause and returns the second result. The second pass starts
    ''' from the pose written by the first, since both read and update the module-level tbpBotPose.
    ''' On an exception, the current tbpBotPose is returned as it stands.
    ''' </summary>
    Public Function ftnLocalizeUsingVectorObjectsTop(ByRef sngDistance As Single,
                                                     ByRef tomTypeOfMovePlanned As TypeOfMove) As typeBotPose
        Try
            tbpBotPose = ftnLocalizeUsingVectorObjects()

            Call subWait_ms(500)
            tbpBotPose = ftnLocalizeUsingVectorObjects()
            Return tbpBotPose

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLocalizeUsingVectorObjectsTop :  " & ex.ToString)
            ftnLocalizeUsingVectorObjectsTop = tbpBotPose
        End Try
    End Function


    ''' <summary>
    ''' Returns tbpBotPose after averaging in a pose from each visible object for which
    ''' ftnFindPoseFromVectorObject reports success. With no visible objects, no valid poses, or a
    ''' failed guard, the pose is returned unchanged.
    ''' </summary>
    Public Function ftnLocalizeUsingVectorObjects() As typeBotPose
        Dim strDebug As String
        Dim intCount As Integer
        Dim intLoopCtr As Integer
        Dim tirObject As typeImageRecognized
        Dim sngObjectBearing As Single
        Dim tmlObjectImagedLocation As typeMapCoordinate
        Dim tmlObjectLocation As typeMapCoordinate
        Dim tbpVectorPose As typeBotPose
        Dim boolFoundPose As Boolean

        Try
            ' Skipped during shutdown, when disconnected, or in simulated movement.
            If Not boolShutDown And boolBotConnected And Not boolSimulatedMovement Then
                If boolDebugVectorIF Then
                    frmDebug.subWritePose(ftnElapsedTimeS() & " ftnLocalizeUsingVectorObjects START:  tbpBotPose  ", tbpBotPose)
                End If

                ' Set while running so subTextAndGraphics shows "Localize"; it is cleared on both
                ' the normal and exception paths below.
                boolLocalizationInProgress = True
                strStatusDriving = "Localize"

                'do not want to rotate the robot because the object pose uncertainties become very large

                If objRecognizedObjects IsNot Nothing Then
                    If objRecognizedObjects.Count > 0 Then

                        ' intCount is reset on each call and passed to ftnFindAvgPose with each
                        ' found pose.
                        intCount = 0
                        For intLoopCtr = 0 To objRecognizedObjects.Count - 1
                            If objRecognizedObjects(intLoopCtr).IsVisible Then

                                ' The box centre in pixels; ftnCameraAngleX_degrees turns it into
                                ' the bearing that is added to the bot's orientation below.
                                tirObject.intPixelX = objRecognizedObjects(intLoopCtr).LastImageRect.X + objRecognizedObjects(intLoopCtr).LastImageRect.Width / 2
                                tirObject.intPixelY = objRecognizedObjects(intLoopCtr).LastImageRect.Y + objRecognizedObjects(intLoopCtr).LastImageRect.Height / 2
                                tirObject.Name = objRecognizedObjects(intLoopCtr).ObjectTypeName
                                tirObject.Name = tirObject.Name.Replace("Custom Cube ", "")
                                sngObjectBearing = ftnCameraAngleX_degrees(tirObject)
                                tmlObjectImagedLocation = ftnLocationFromEstimatedPose(tbpBotPose, 0, sngCameraOffset)  'Location of the center of the camera is 4.7 cm forward of the center of the WHEELS.  This puts it at about the front of the vehicle when back is fully retracted.  When back is fully extended, it is about 8 cm back of the front of the vehicle.
                                ' The object is placed by projecting from the camera location
                                ' along orientation plus bearing. The range is converted from cm
                                ' to inches and 1.8 is added, e.g. 50.8 cm gives 20 + 1.8 = 21.8
                                ' inches.
                                tmlObjectLocation = ftnLocationFromLocation(tmlObjectImagedLocation, ftnConvertTo360(tbpBotPose.Orientation + sngObjectBearing), ftnObjectDistanceFromCamera_cm(intLoopCtr) / 2.54 + 1.8)  'Range and bearing are used to estimate the location of the object being imaged
                                tirObject.sngDistanceFromBotCenter_i = ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmlObjectLocation) 'used just for debug


                                ' This call sets boolFoundPose, which decides whether the
                                ' resulting pose is averaged in.
                                tbpVectorPose = ftnFindPoseFromVectorObject(tirObject, tbpBotPose, boolFoundPose)

                                If boolFoundPose Then
                                    ' The running estimate is blended with the object-derived
                                    ' pose, so each successful object refines the estimate left by
                                    ' the one before it.
                                    tbpBotPose = ftnFindAvgPose(tbpBotPose, tbpVectorPose, 0, intCount)

                                    If boolDebugVectorIF Then

                                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeUsingVectorObjects :  Name = " & objRecognizedObjects(intLoopCtr).ObjectTypeName)
                                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeUsingVectorObjects :  Range = " & tirObject.sngDistanceFromBotCenter_i)
                                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeUsingVectorObjects :  PixelX = " & tirObject.intPixelX)
                                        frmDebug.subWritePose(ftnElapsedTimeS() & " ftnLocalizeUsingVectorObjects :  tbpVectorPose for :" & objRecognizedObjects(intLoopCtr).ObjectTypeName, tbpVectorPose)
                                        frmDebug.subWritePose(ftnElapsedTimeS() & " ftnLocalizeUsingVectorObjects :  Avg tbpBotPose for :" & objRecognizedObjects(intLoopCtr).ObjectTypeName, tbpBotPose)
                                    End If
                                Else 'didn't find a pose for this object.
                                    If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ------ ftnLocalizeUsingVectorObjects : Invalid Location calculated for :" & objRecognizedObjects(intLoopCtr).ObjectTypeName)

                                End If

                            End If

                        Next

                        If boolDebugVectorIF Then
                            frmDebug.subWritePose(ftnElapsedTimeS() & " // ftnLocalizeUsingVectorObjects :  tbpBotPose ", tbpBotPose)
                        End If
                    End If
                End If

            End If
            ' The result is assigned before the flag is cleared. When the guard failed, this only
            ' clears a flag that was never set.
            ftnLocalizeUsingVectorObjects = tbpBotPose
            boolLocalizationInProgress = False

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLocalizeUsingVectorObjects :  " & ex.ToString)
            boolLocalizationInProgress = False
            Return tbpBotPose
        End Try
    End Function

    ''' <summary>
    ''' intObjectNumber indexes objRecognizedObjects, so it must refer to the same snapshot the
    ''' caller iterated. Returns 0 when the guard fails, because the function value is never
    ''' assigned then, and 9999 after an exception.
    ''' </summary>
    Public Function ftnObjectDistanceFromCamera_cm(ByRef intObjectNumber As Integer) As Single
        Try
            ' Degrees-to-radians factor for Math.Cos.
            Const PIOV180 As Double = 0.017453
            Dim sngAngle As Single
            Dim trvVector As typeImageRecognized
            Dim sngHeight As Single

            If Not boolShutDown And boolBotConnected And Not boolSimulatedMovement Then

                trvVector.intPixelX = objRecognizedObjects(intObjectNumber).LastImageRect.X + objRecognizedObjects(intObjectNumber).LastImageRect.Width / 2
                ' The point here is the box centre, the same point localization uses. Only this
                ' point feeds the angles that divide the distance below.
                trvVector.intPixelY = objRecognizedObjects(intObjectNumber).LastImageRect.Y + objRecognizedObjects(intObjectNumber).LastImageRect.Height / 2
                trvVector.Name = objRecognizedObjects(intObjectNumber).ObjectTypeName
                trvVector.Name = trvVector.Name.Replace("Custom Cube ", "")
                sngAngle = ftnCameraAngleX_degrees(trvVector)

                ' Distance is taken as inversely proportional to the box height in pixels, with a
                ' constant per object type; e.g. a LightCube 50 px tall gives 1725 / 50 = 34.5 cm.
                ' Matching uses the full type name, so every name other than these two falls to
                ' Case Else.
                Select Case objRecognizedObjects(intObjectNumber).ObjectTypeName
                    Case "Charger"
                        ' For the charger, 4 is also subtracted after the division.
                        sngHeight = 3835 / objRecognizedObjects(intObjectNumber).LastImageRect.Height - 4    'the height input is the top of the light bar
                    Case "LightCube"
                        sngHeight = 1725 / objRecognizedObjects(intObjectNumber).LastImageRect.Height
                    Case Else
                        sngHeight = 4906 / objRecognizedObjects(intObjectNumber).LastImageRect.Height
                End Select

                ' InStr returns a nonzero position when the text is found, which counts as True.
                ' The first of 15, 16 or 14 found in the full name scales the estimate by 0.31;
                ' other names are left unscaled.
                If InStr(objRecognizedObjects(intObjectNumber).ObjectTypeName, "15") Then
                    sngHeight *= 0.31   '0.31 is empirical fudge factor to calibrate distances measured at 2m
                ElseIf InStr(objRecognizedObjects(intObjectNumber).ObjectTypeName, "16") Then
                    sngHeight *= 0.31   'counters angle that is slightly off
                ElseIf InStr(objRecognizedObjects(intObjectNumber).ObjectTypeName, "14") Then
                    sngHeight *= 0.31
                End If

                ' Dividing by the cosines of the horizontal and vertical camera angles lengthens
                ' the estimate for objects away from the image centre. At the centre both cosines
                ' are 1; at 10 degrees in X alone the estimate grows by about 1.5 percent.
                sngHeight = sngHeight / Math.Cos(sngAngle * PIOV180) / Math.Cos(ftnCameraAngleY_degrees(trvVector) * PIOV180) 'soh cah toa  ... Tangent = opposite/adjacent, sin = opposite/hypotenuse(distance)

                ftnObjectDistanceFromCamera_cm = sngHeight

            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnObjectDistanceFromCamera_cm :  " & ex.ToString)
            ftnObjectDistanceFromCamera_cm = 9999   'not found
        End Try
    End Function

End Module
