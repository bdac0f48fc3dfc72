''' <summary>
''' Runs a G-code drawing on the robot: ftnGCode_Top splits the program text into lines,
''' ftnGcodeVariables turns each line's words into a typeGcodeVariables record, and the G0 to G3
''' handlers turn that record into arm, turn and drive commands on avrVector.Behavior. The
''' module-level tgvGcodeVariables carries values from one line to the next, so a word missing from
''' a line keeps its earlier value. tbppBotPose holds the estimated pose; ftnGCode_Top resets it,
''' and each handler plans its move from it and updates it afterwards. Each handler overwrites the
''' shared speed globals from the feed rate and restores fixed defaults afterwards. On an exception,
''' subStopDrawingAfterError restores them and sets boolStop, which ends the line loop.
''' </summary>
Module modGcode
    ''' <summary>
    ''' Location is in inches (the file's millimetres divided by 25.4) and Orientation in degrees.
    ''' Within this module it comes only from commanded moves: it is set to the origin at 270 when a
    ''' drawing starts and rewritten after each turn and straight drive.
    ''' </summary>
    Public tbppBotPose As typeBotPoseP

    ''' <summary>
    ''' sngX, sngY, sngI and sngJ stay in the file's millimetres until a handler divides them by
    ''' 25.4. sngF is the F word divided by 60, so F600 is stored as 10 and later used as the cm/s
    ''' drive speed.
    ''' </summary>
    Public Structure typeGcodeVariables
        Dim strOperation As String
        Dim sngX As Single
        Dim sngY As Single
        Dim sngI As Single
        Dim sngJ As Single
        Dim sngF As Single
    End Structure
    ''' <summary>
    ''' ftnGCode_Top resets this per drawing and stores each ftnGcodeVariables result back into it,
    ''' which is what makes values carry over between lines. The G handlers take a parameter of the
    ''' same name, which hides this field inside them.
    ''' </summary>
    Dim tgvGcodeVariables As typeGcodeVariables
    Public Function ftnGcodeVariables(ByRef strGcodeLineParsedByWord As String()) As typeGcodeVariables
        Dim strFirstChar As String
        ' Starting from the previous line's values means only words present on this line change
        ' anything. For example, after "G1 X10 Y5 F600", a line "X20" yields G1, X 20, Y 5, F 10,
        ' so it runs as another G1 move.
        ftnGcodeVariables = tgvGcodeVariables 'set initial value
        Try
            'Go thru the strGcodeLineParsedByWord one word as a time locating the strings.
            'and build a array of string variables
            Dim i As Integer : i = 0
            ' The "EOL" word that ftnGCode_Top appends marks the end. Without it the index runs
            ' past the array, and the exception is logged with the values gathered so far
            ' returned. A stop or shutdown request ends the scan early with a partly filled
            ' record.
            Do While (boolStop = False) And (boolShutDown = False) And (strGcodeLineParsedByWord(i) <> "EOL")

                ' Dispatch uses only the first character, in upper or lower case. Words starting
                ' with anything else, and empty words left by repeated spaces, match no case and
                ' are skipped.
                strFirstChar = Left(strGcodeLineParsedByWord(i), 1)
                'Build Variables
                Select Case strFirstChar
                    Case "G"
                        ' The whole word is kept, so ftnGCode_Top later compares the exact text,
                        ' such as G1 or G01; a lowercase g1 stays g1 and runs nothing there.
                        ftnGcodeVariables.strOperation = strGcodeLineParsedByWord(i)
                    Case "g"
                        ftnGcodeVariables.strOperation = strGcodeLineParsedByWord(i)
                    Case "X"
                        ' Replace removes the letter and Val reads the leading number, so X-12.5
                        ' gives -12.5; a word with no number after the letter gives 0.
                        ftnGcodeVariables.sngX = Val(Replace(strGcodeLineParsedByWord(i), "X", ""))
                    Case "x"
                        ftnGcodeVariables.sngX = Val(Replace(strGcodeLineParsedByWord(i), "x", ""))
                    Case "Y"
                        ftnGcodeVariables.sngY = Val(Replace(strGcodeLineParsedByWord(i), "Y", ""))
                    Case "y"
                        ftnGcodeVariables.sngY = Val(Replace(strGcodeLineParsedByWord(i), "y", ""))
                    Case "I"
                        ftnGcodeVariables.sngI = Val(Replace(strGcodeLineParsedByWord(i), "I", ""))
                    Case "i"
                        ftnGcodeVariables.sngI = Val(Replace(strGcodeLineParsedByWord(i), "i", ""))
                    Case "J"
                        ftnGcodeVariables.sngJ = Val(Replace(strGcodeLineParsedByWord(i), "J", ""))
                    Case "j"
                        ftnGcodeVariables.sngJ = Val(Replace(strGcodeLineParsedByWord(i), "j", ""))
                    Case "F"
                        ' Dividing the per-minute feed by 60 gives a per-second value: F300
                        ' becomes 5, the same as the default set in ftnGCode_Top.
                        ftnGcodeVariables.sngF = Val(Replace(strGcodeLineParsedByWord(i), "F", "")) / 60
                    Case "f"
                        ftnGcodeVariables.sngF = Val(Replace(strGcodeLineParsedByWord(i), "f", "")) / 60
                End Select
                i += 1
            Loop

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGcodeVariables" & ex.ToString)
        End Try
    End Function 'ftnGcodeVariables() 
    ''' <summary>
    ''' The ByRef arguments are only read; callers here pass values already divided by 25.4 into
    ''' inches.
    ''' </summary>
    Public Function ftnConvertTotmcp(ByRef sngX As Single, ByRef sngY As Single) As typeMapCoordinateP
        ftnConvertTotmcp.X = sngX
        ftnConvertTotmcp.Y = sngY
    End Function 'ftnConvertTotmcp()
    Public Function ftnConvertTotbpp(ByRef sngX As Single, ByRef sngY As Single, ByRef sngOrientation As Single) As typeBotPoseP
        ftnConvertTotbpp.Location.X = sngX
        ftnConvertTotbpp.Location.Y = sngY
        ftnConvertTotbpp.Orientation = sngOrientation
    End Function 'ftnConvertTotbpp()
    ''' <summary>
    ''' Returns True when the line loop ends normally and False when an exception escapes, since the
    ''' Catch branch has no Return. boolPauseCommands and boolDrawingMode are set here and cleared
    ''' on both exits.
    ''' </summary>
    Public Async Function ftnGCode_Top(strGcodeFile As String) As Task(Of Boolean)
        Dim strGcodeLineParsedByWord() As String
        Dim i As Integer
        Dim strWord As String
        Try
            boolDrawingMode = True
            boolStop = False
            'Debug
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(Now() & " ftnGCode_Top :  strGcodeFile = " & strGcodeFile)
            boolPauseCommands = True
            strStatusDriving = "Drawing"

            'Set Estimated Starting Bot Pose
            tbppBotPose.Location.X = 0.0
            tbppBotPose.Location.Y = 0.0
            ' Every drawing assumes the bot starts at the origin facing 270 degrees; the first
            ' move's turn angle is computed from this estimate.
            tbppBotPose.Orientation = 270

            'Initialize Variables
            With tgvGcodeVariables
                .strOperation = ""
                .sngX = 0.0
                .sngY = 0.0
                .sngI = 0.0
                .sngJ = 0.0
                ' F starts at 5 so that moves before any F word still get a nonzero speed.
                .sngF = 5.0
            End With

            'Load gcode file into the gcode array strGcodeLines()
            strGcodeFile = Replace(strGcodeFile, vbCrLf, vbCr)
            ' CRLF is replaced before LF so a Windows line break becomes one CR rather than two,
            ' which would add an empty line.
            strGcodeFile = Replace(strGcodeFile, vbLf, vbCr)
            ' The EOF sentinel makes the loop below find a stop line even when the program has no
            ' M2, M02 or M30.
            strGcodeFile = strGcodeFile & vbCr & "EOF"
            Dim strGcodeLines() As String = Split(strGcodeFile, vbCr)

            i = 0
            ' Lines are compared whole and exactly, so only a line that is exactly M2, M02, M30 or
            ' EOF ends the program. A failed move sets boolStop through subStopDrawingAfterError,
            ' which also ends this loop; the completion status below is then still set and True
            ' returned.
            Do While (boolStop = False) And (boolShutDown = False) And (strGcodeLines(i) <> "M2") And (strGcodeLines(i) <> "M02") And (strGcodeLines(i) <> "M30") And (strGcodeLines(i) <> "EOF")
                strGcodeLines(i) = strGcodeLines(i) & " EOL"
                'append EOL after each gcode line so ftnGcodeVariables() knows where line ends

                'Break GCode into an array of words
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ftnGCode_Top" & i & " : " & strGcodeLines(i))
                ' Split with no delimiter splits on spaces, so "G1 X10 Y5 EOL" becomes four words.
                strGcodeLineParsedByWord = Split(strGcodeLines(i))

                'Build necessary varables of each gcodeline & store in the following variables
                tgvGcodeVariables = ftnGcodeVariables(strGcodeLineParsedByWord)

                'Execute the corresponidng gcode function
                strWord = tgvGcodeVariables.strOperation
                ' Any other operation runs nothing, including the empty operation on lines before
                ' the first G word, though the line's X, Y, I, J and F still update the shared
                ' record. Each move is awaited before the next line is parsed.
                Select Case strWord
                    Case "G0"
                        Await ftnG0(tgvGcodeVariables)
                    Case "G00"
                        Await ftnG0(tgvGcodeVariables)
                    Case "G1"
                        Await ftnG1(tgvGcodeVariables)
                    Case "G01"
                        Await ftnG1(tgvGcodeVariables)
                    Case "G2"
                        Await ftnG2(tgvGcodeVariables)
                    Case "G02"
                        Await ftnG2(tgvGcodeVariables)
                    Case "G3"
                        Await ftnG3(tgvGcodeVariables)
                    Case "G03"
                        Await ftnG3(tgvGcodeVariables)
                End Select

                'Go to next gcodeline
                i += 1
            Loop

            strStatusDriving = "Drawing Complete"
            Beep()
            boolPauseCommands = False
            boolDrawingMode = False
            Return True
        Catch ex As Exception
            ' Failure here leaves boolStop unchanged and is signalled with three beeps instead of
            ' one.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGCode_Top" & ex.ToString)
            boolPauseCommands = False
            boolDrawingMode = False
            Beep()
            Beep()
            Beep()
        End Try
    End Function 'ftnGCode_Top()
    ''' <summary>
    ''' Moves to X, Y without the ftnArmHeight(0, ...) call that G1 to G3 make before drawing.
    ''' Returns True, or False after an exception.
    ''' </summary>
    Public Async Function ftnG0(tgvGcodeVariables As typeGcodeVariables) As Task(Of Boolean)
        Dim sngTurnAngle As Single
        Dim tmcpTargetLocation As typeMapCoordinateP
        Try
            'This function moves the bot to a specific location before lowering the pen.

            'Set Drive Speed
            sngBotLinearVelocity_cmps = tgvGcodeVariables.sngF
            sngBotLinearVelocityMax_cmps = tgvGcodeVariables.sngF
            sngBotLinearAcceleration_cmps2 = tgvGcodeVariables.sngF
            sngBotAngularVelocity_dps = 25.0
            sngBotAngularAcceleration_dps2 = 5.0
            subRecalculateBotSpeeds()

            'Move pen to low position
            Await ftnArmHeight(75.0, 70.0, 70.0).ConfigureAwait(False)

            'Turn Bot Towards Target Location
            Await avrVector.Behavior.DriveStraight(sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)

            ' G-code millimetres become inches, so X50.8 becomes 2.0.
            tmcpTargetLocation = ftnConvertTotmcp(tgvGcodeVariables.sngX / 25.4, tgvGcodeVariables.sngY / 25.4)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG0 :  tmcpTargetLocation = " & tmcpTargetLocation.X & ", " & tmcpTargetLocation.Y)

            ' ftnTurnAngle gives the relative turn from the stored orientation toward the target.
            ' It is applied below and then added to that orientation.
            sngTurnAngle = ftnTurnAngle(tbppBotPose, tmcpTargetLocation)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG0 :  sngTurnAngle = " & sngTurnAngle)

            ' With the forward drive by sngPenToBotCenter_mm before it and the equal backward
            ' drive after it, this turn pivots about the point that distance ahead of the bot's
            ' centre. That is why tbppBotPose.Location is not changed by these steps. Multiplying
            ' by 0.017453 turns degrees into radians, so 90 becomes about 1.571.
            Await avrVector.Behavior.TurnInPlace(sngTurnAngle * 0.017453, sngBotAngularVelocity_dps * 0.017453, 0, 0, 0, 0).ConfigureAwait(False)
            ' The orientation is updated from the commanded angle, not from a reading, and passed
            ' through ftnConvertTo360 before it is stored.
            tbppBotPose.Orientation = ftnConvertTo360(tbppBotPose.Orientation + sngTurnAngle)

            'Drive to Pen lift location
            Await avrVector.Behavior.DriveStraight(-sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)

            'Move to Target Location
            Dim sngDistance_i As Single
            ' Distance in inches from the unchanged pose location to the target.
            sngDistance_i = ftnDistanceBetweenLocations_i(tbppBotPose.Location, tmcpTargetLocation)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG0 :  sngDistance_i = " & sngDistance_i)

            ' Multiplying inches by 25.4 gives millimetres, and multiplying the cm/s speed by 10
            ' gives mm/s: 2 in at F600 is 50.8 mm at 100.
            Await avrVector.Behavior.DriveStraight(sngDistance_i * 25.4, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)
            ' The pose is set to the commanded target rather than measured, so the next move is
            ' planned from this position.
            tbppBotPose.Location = tmcpTargetLocation

            'Restore Default Drive Speeds
            sngBotLinearVelocity_cmps = 10.0
            sngBotLinearVelocityMax_cmps = 10.0
            sngBotLinearAcceleration_cmps2 = 10.0
            sngBotAngularVelocity_dps = 50.0
            sngBotAngularAcceleration_dps2 = 10.0
            subRecalculateBotSpeeds()

            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnG0" & ex.ToString)
            ' Restores the default speeds and sets boolStop, then the function returns False by
            ' default; the drawing loop stops before the next line.
            subStopDrawingAfterError()
        End Try
    End Function 'ftnG0()
    ''' <summary>
    ''' Follows the same pivot and straight drive as ftnG0, but ftnArmHeight(0, 20, 20) runs between
    ''' them, and the motion calls pass 1 as their last argument where ftnG0 passes 0.
    ''' </summary>
    Public Async Function ftnG1(tgvGcodeVariables As typeGcodeVariables) As Task(Of Boolean)
        Dim sngTurnAngle As Single
        Dim tmcpTargetLocation As typeMapCoordinateP
        Try
            'This function draws a stright line from the bots current location to the specified X & Y Locations

            'Set Drive Speed
            sngBotLinearVelocity_cmps = tgvGcodeVariables.sngF
            sngBotLinearVelocityMax_cmps = tgvGcodeVariables.sngF
            sngBotLinearAcceleration_cmps2 = tgvGcodeVariables.sngF
            sngBotAngularVelocity_dps = 25.0
            sngBotAngularAcceleration_dps2 = 5.0
            subRecalculateBotSpeeds()

            'Move pen to low position
            Await ftnArmHeight(75, 70, 70).ConfigureAwait(False)

            'Turn Bot Towards Target Location
            Await avrVector.Behavior.DriveStraight(sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 1).ConfigureAwait(False)

            tmcpTargetLocation = ftnConvertTotmcp(tgvGcodeVariables.sngX / 25.4, tgvGcodeVariables.sngY / 25.4)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG1 :  tmcpTargetLocation = " & tmcpTargetLocation.X & ", " & tmcpTargetLocation.Y)

            sngTurnAngle = ftnTurnAngle(tbppBotPose, tmcpTargetLocation)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG1 :  sngTurnAngle = " & sngTurnAngle)
            ' Unlike the other handlers, this turn passes 0.017453, one degree in radians, as its
            ' fourth argument.
            Await avrVector.Behavior.TurnInPlace(sngTurnAngle * 0.017453, sngBotAngularVelocity_dps * 0.017453, 0, 0.017453F, 0, 1).ConfigureAwait(False)
            tbppBotPose.Orientation = ftnConvertTo360(tbppBotPose.Orientation + sngTurnAngle)

            'Drive to Pen lift location
            Await avrVector.Behavior.DriveStraight(-sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 1).ConfigureAwait(False)

            ' The arm call comes only after the pivot, so the turn is made with the arm still at
            ' 75.
            Await ftnArmHeight(0.0, 20.0, 20.0).ConfigureAwait(False)

            'Move to Target Location
            Dim sngDistance_i As Single
            sngDistance_i = ftnDistanceBetweenLocations_i(tbppBotPose.Location, tmcpTargetLocation)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG1 :  sngDistance_i (mm) = " & sngDistance_i * 25.4)

            Await avrVector.Behavior.DriveStraight(sngDistance_i * 25.4, sngBotLinearVelocity_cmps * 10, 0, 1).ConfigureAwait(False)
            tbppBotPose.Location = tmcpTargetLocation 'Update BotPose

            'Restore Default Drive Speeds
            sngBotLinearVelocity_cmps = 10.0
            sngBotLinearVelocityMax_cmps = 10.0
            sngBotLinearAcceleration_cmps2 = 10.0
            sngBotAngularVelocity_dps = 50.0
            sngBotAngularAcceleration_dps2 = 10.0
            subRecalculateBotSpeeds()

            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnG1" & ex.ToString)
            subStopDrawingAfterError()
        End Try
    End Function 'ftnG1()
    Public Async Function ftnG2(tgvGcodeVariables As typeGcodeVariables) As Task(Of Boolean)
        Dim sngTurnAngle As Single
        Dim tbppTargetPose, tbppCenterofRoatation As typeBotPoseP
        Dim tmcpTargetLocation As typeMapCoordinateP
        Try
            'This function draws a clockwise circular path from the bots current location to the specified X & Y Locations

            'Set Drive Speed
            sngBotLinearVelocity_cmps = tgvGcodeVariables.sngF
            sngBotLinearVelocityMax_cmps = tgvGcodeVariables.sngF
            sngBotLinearAcceleration_cmps2 = tgvGcodeVariables.sngF
            sngBotAngularVelocity_dps = 25
            sngBotAngularAcceleration_dps2 = 10
            subRecalculateBotSpeeds()

            'Move pen to low position
            Await ftnArmHeight(75, 70, 70).ConfigureAwait(False)

            'Turn Bot Towards Target Location
            Await avrVector.Behavior.DriveStraight(sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)

            tmcpTargetLocation = ftnConvertTotmcp(tgvGcodeVariables.sngX / 25.4, tgvGcodeVariables.sngY / 25.4)
            ' The target orientation is passed as 0; only the location of the arc's end comes from
            ' the line.
            tbppTargetPose = ftnConvertToPose(tmcpTargetLocation, 0)

            tbppCenterofRoatation.Location = ftnConvertTotmcp(tbppBotPose.Location.X + tgvGcodeVariables.sngI / 25.4, tbppBotPose.Location.Y + tgvGcodeVariables.sngJ / 25.4)
            Dim sngPenToCenter_mm As Single = CSng(Math.Atan(sngPenToBotCenter_mm / Math.Sqrt(Math.Pow(tgvGcodeVariables.sngI, 2) + Math.Pow(tgvGcodeVariables.sngJ, 2))) * 57.3)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG2 :  tmcpCenterOfRotation (mm) = " & tbppCenterofRoatation.Location.X * 25.4 & ", " & tbppCenterofRoatation.Location.Y * 25.4)

            ' Adding 90 to the turn that would face the centre puts the centre a quarter turn to
            ' the side of the new heading; the sum passes through ftnConvertTo180 before the turn.
            sngTurnAngle = ftnConvertTo180(ftnTurnAngle(tbppBotPose, tbppCenterofRoatation.Location) + 90)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG2 :  sngTurnAngle = " & sngTurnAngle)

            Await avrVector.Behavior.TurnInPlace(sngTurnAngle * 0.017453, sngBotAngularVelocity_dps * 0.017453, 0, 0, 0, 0).ConfigureAwait(False)
            tbppBotPose.Orientation = ftnConvertTo360(tbppBotPose.Orientation + sngTurnAngle)

            'Drive to Pen lift location
            Await avrVector.Behavior.DriveStraight(-sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)

            'Draw Arc
            Await ftnArmHeight(0.0, 20.0, 20.0).ConfigureAwait(False)

            ' ftnG2 and ftnG3 pass the same arguments here; within this module they differ only in
            ' the plus or minus 90 of the turn.
            Await ftnVectorMoveCurved(tbppBotPose, tbppTargetPose, tbppCenterofRoatation.Location)

            'Restore Default Drive Speeds
            sngBotLinearVelocity_cmps = 10.0
            sngBotLinearVelocityMax_cmps = 10.0
            sngBotLinearAcceleration_cmps2 = 10.0
            sngBotAngularVelocity_dps = 50.0
            sngBotAngularAcceleration_dps2 = 10.0
            subRecalculateBotSpeeds()

            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnG2" & ex.ToString)
            subStopDrawingAfterError()
        End Try
    End Function 'ftnG2() 
    ''' <summary>
    ''' Mirrors ftnG2 step for step, except that the turn toward the centre uses minus 90.
    ''' </summary>
    Public Async Function ftnG3(tgvGcodeVariables As typeGcodeVariables) As Task(Of Boolean)
        Dim sngTurnAngle As Single
        Dim tbppTargetPose, tbppCenterofRoatation As typeBotPoseP
        Dim tmcpTargetLocation As typeMapCoordinateP
        Try
            'This function draws a counter clockwise circular path from the bots current location to the specified X & Y Locations

            'Set Drive Speed
            sngBotLinearVelocity_cmps = tgvGcodeVariables.sngF
            sngBotLinearVelocityMax_cmps = tgvGcodeVariables.sngF
            sngBotLinearAcceleration_cmps2 = tgvGcodeVariables.sngF
            sngBotAngularVelocity_dps = 25.0
            sngBotAngularAcceleration_dps2 = 10.0
            subRecalculateBotSpeeds()

            'Move pen to low position
            Await ftnArmHeight(75, 70, 70).ConfigureAwait(False)

            'Turn Bot Towards Target Location
            Await avrVector.Behavior.DriveStraight(sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)

            tmcpTargetLocation = ftnConvertTotmcp(tgvGcodeVariables.sngX / 25.4, tgvGcodeVariables.sngY / 25.4)
            tbppTargetPose = ftnConvertToPose(tmcpTargetLocation, 0)
            tbppCenterofRoatation.Location = ftnConvertTotmcp(tbppBotPose.Location.X + tgvGcodeVariables.sngI / 25.4, tbppBotPose.Location.Y + tgvGcodeVariables.sngJ / 25.4)

            Dim sngPenToCenter_mm As Single = CSng(Math.Atan(sngPenToBotCenter_mm / Math.Sqrt(Math.Pow(tgvGcodeVariables.sngI, 2) + Math.Pow(tgvGcodeVariables.sngJ, 2))) * 57.3)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG3 :  tmcpCenterOfRotation (mm) = " & tbppCenterofRoatation.Location.X * 25.4 & ", " & tbppCenterofRoatation.Location.Y * 25.4)

            ' Subtracting 90 instead of adding it puts the centre on the opposite side of the
            ' heading from ftnG2.
            sngTurnAngle = ftnConvertTo180(ftnTurnAngle(tbppBotPose, tbppCenterofRoatation.Location) - 90)
            'Debug 
            If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnG3 :  sngTurnAngle = " & sngTurnAngle)
            Await avrVector.Behavior.TurnInPlace(sngTurnAngle * 0.017453, sngBotAngularVelocity_dps * 0.017453, 0, 0, 0, 0).ConfigureAwait(False)
            tbppBotPose.Orientation = ftnConvertTo360(tbppBotPose.Orientation + sngTurnAngle)

            'Drive to Pen lift location
            Await avrVector.Behavior.DriveStraight(-sngPenToBotCenter_mm, sngBotLinearVelocity_cmps * 10, 0, 0).ConfigureAwait(False)

            'Draw Arc
            Await ftnArmHeight(0.0, 20.0, 20.0).ConfigureAwait(False)
            Await ftnVectorMoveCurved(tbppBotPose, tbppTargetPose, tbppCenterofRoatation.Location)

            'Restore Default Drive Speeds
            sngBotLinearVelocity_cmps = 10.0
            sngBotLinearVelocityMax_cmps = 10.0
            sngBotLinearAcceleration_cmps2 = 10.0
            sngBotAngularVelocity_dps = 50.0
            sngBotAngularAcceleration_dps2 = 10.0
            subRecalculateBotSpeeds()

            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnG3" & ex.ToString)
            subStopDrawingAfterError()
        End Try
    End Function 'ftnG3()
    ''' <summary>
    ''' After a failed drawing move the pose is no longer known: the default drive speeds are restored
    ''' and the drawing stops.
    ''' </summary>
    Private Sub subStopDrawingAfterError()
        ' These are the same defaults each handler restores after a successful move.
        sngBotLinearVelocity_cmps = 10.0
        sngBotLinearVelocityMax_cmps = 10.0
        sngBotLinearAcceleration_cmps2 = 10.0
        sngBotAngularVelocity_dps = 50.0
        sngBotAngularAcceleration_dps2 = 10.0
        subRecalculateBotSpeeds()
        ' Setting boolStop ends both the word loop in ftnGcodeVariables and the line loop in
        ' ftnGCode_Top; only the start of a new drawing in ftnGCode_Top clears it.
        boolStop = True
    End Sub
End Module
