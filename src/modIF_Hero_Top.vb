' Turns text commands such as move, pose, stop and shutdown into command strings sent through
' ftnHero_Communicate, and keeps the shared pose and move state in step with them. ftnHeroCommand
' splits the command on spaces and dispatches on the first word; any word it does not recognise
' sends the whole command through unchanged. Moves work in four steps. They plan a target pose by
' dead reckoning and record it with ftnSetMoveInfo. They send a hex-encoded amount, then poll with
' GV until the reply contains GotAHero or a deadline passes. Finally they adopt the planned pose
' as the current one. The module also streams GOTAHERO.S19 line by line, runs a stepped sonar
' sweep into trvScanVectors, and converts hex replies to numbers.
Option Strict Off
Option Explicit On
Imports Vector = Anki.Vector
Imports System
Imports System.IO
Imports System.Speech.Synthesis
Imports VB = Microsoft.VisualBasic
Imports System.Threading

Module modIF_Hero_Top

    ' -----------------  H E R O
    Public Function ftnHeroCommand(ByRef strCommand As String) As String
        Dim strResult As String = ""
        Dim strParsedText() As String
        Dim intI As Integer

        Try


            ' Split on single spaces, so element 0 always exists, but repeated spaces give empty
            ' tokens; handlers that read element 1 must cope with it being absent.
            strParsedText = strCommand.Split(" ")

            ' While shutting down or simulating movement, every command, shutdown included,
            ' returns an empty string without touching the robot.
            If boolShutDown = True Or boolSimulatedMovement = True Then
                Return ""
            End If
            Select Case strParsedText(0)

                Case "move"
                    ' With boolStop set a move is dropped and the reply stays empty.
                    If boolStop Then Exit Select
                    strResult = ftnMoveCommand(strParsedText, strCommand)


                Case "battery"
                    strResult = ftnGetBattery(strParsedText, strCommand)


                Case "input"
                    ' The input subcommand needs a second word; input alone, or an unknown second
                    ' word, returns an empty string.
                    If UBound(strParsedText) > 0 Then
                        If strParsedText(1) = "analog" Then
                            strResult = ftnGetAnalog(strParsedText, strCommand)
                        ElseIf strParsedText(1) = "digital" Then
                            ' ftnGetDigital returns a Byte, which becomes its decimal text here.
                            strResult = ftnGetDigital()
                        End If
                    End If


                Case "pose"
                    strResult = ftnGetPose(strParsedText)


                Case "moving"
                    strResult = ftnMoving()


                Case "bumper"
                    strResult = ftnGetBumper(strParsedText, strCommand)


                Case "set"
                    strResult = ftnSet(strParsedText, strCommand)


                Case "stop"
                    strResult = ftnStop(strParsedText, strCommand)


                Case "shutdown"
                    ' ftnHero_Close returns a Boolean, so the reply becomes the text True or
                    ' False.
                    strResult = ftnHero_Close()


                Case Else
                    ' Unrecognised commands go to the robot verbatim, waiting up to 30000 for the
                    ' > prompt, and its reply is returned as is.
                    strResult = ftnHero_Communicate(strCommand, ">", 30000)

            End Select


        Catch ex As Exception
            ' Exceptions are logged and the caller gets whatever strResult held at that point,
            ' normally an empty string.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnHeroCommand" & " :  " & ex.ToString)


        End Try
        Return strResult

    End Function

    Public Function ftnHero_Close() As Boolean

        Try


            '------------------------close communication with Hero
            If comBot IsNot Nothing AndAlso comBot.IsOpen Then comBot.Close()
            ' boolBotConnected is cleared only when boolHeroSelected was set; otherwise only the
            ' port is closed.
            If boolHeroSelected Then
                boolBotConnected = False
            End If
            boolHeroSelected = False
            Return True
        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnHero_Close" & " :  " & ex.ToString)
            Return False
        End Try

    End Function

    Public Function ftnMoving() As String

        Try
            ' Reports the shared tmiMoveInfo flag as the text True or False, which the dispatcher
            ' returns directly.
            If tmiMoveInfo.boolBotIsMoving Then
                Return "True"
            Else
                Return "False"
            End If
        Catch ex As Exception
            ftnMoving = "False"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnMoving" & " :  " & ex.ToString)

        End Try
    End Function

    Private Function ftnMoveCommand(ByRef strParsedText() As String, strCommand As String) As String

        ' OK is set before parsing, so a move with no amount, whose index error is caught below,
        ' still reports OK.
        ftnMoveCommand = "OK"

        Try
            Dim sngAmount As Single = Val(strParsedText(1))
            ' The branch is chosen by tomTypeOfMovePlanned as left by earlier planning, not by a
            ' word in the command; only the amount in element 1 is read, and Val gives 0 for
            ' non-numeric text.
            ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True)
            If tomTypeOfMovePlanned = TypeOfMove.TURN Then
                ftnMoveCommand = ftnHeroTurn(sngAmount)
            ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Then
                ftnMoveCommand = ftnHeroFwd(sngAmount)
            End If
            ' Rewrites the current move info with the last argument False once the turn or forward
            ' move has returned.
            ftnSetMoveInfo(tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose, False)


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnMoveCommand" & " :  " & ex.ToString)
            ' Dumps every token so the failing command can be seen in the log.
            For intI As Integer = 0 To UBound(strParsedText)
                frmDebug.subWriteLogs(intI & " strParsedText " & strParsedText(intI))
            Next

        End Try

    End Function
    Public Function ftnHeroTurn(ByRef sngTurnAngle As Single) As String

        Try
            ftnHeroTurn = ""

            '------------------------ Save Starting Pose
            tbpTargetPosePlanned = ftnTurnDR(tbpBotPose, sngTurnAngle, True)
            ' The planned target replaces tbpBotPose after the wait loop ends, including when the
            ' loop ends on the deadline or on shutdown rather than on the GotAHero reply.
            tomTypeOfMovePlanned = TypeOfMove.TURN
            ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpTargetPosePlanned, True)


            '==================Time-based Programming=========
            Dim intNumberOfMillisecondsToTurn As Integer = Math.Abs(sngTurnAngle) * 0.1624
            Dim strHexMillisecondTime As String


            '------------------------set turn speed and direction based on bearing
            If sngTurnAngle >= 0 Then
                ftnHero_Communicate("GMC3E800", ">", 80000)    'set clockwise direction
                ' The bias shortens positive turns and lengthens negative ones by one eighth of
                ' its value; with a bias of 2, 15 becomes 15 * 0.75 = 11.25, stored as 11.
                intNumberOfMillisecondsToTurn = intNumberOfMillisecondsToTurn * (1 - sngSteeringBiasOffsetCorrection / 8)
            Else
                ftnHero_Communicate("GMC3EC93", ">", 80000)    'set counterclockwise direction
                intNumberOfMillisecondsToTurn = intNumberOfMillisecondsToTurn * (1 + sngSteeringBiasOffsetCorrection / 8)
            End If
            ' Hex gives uppercase digits and padding keeps at least two, so 11 becomes 0B and the
            ' command sent is GMD3080B; values above 255 give three or more digits unchanged.
            strHexMillisecondTime = Hex(intNumberOfMillisecondsToTurn)

            If Len(strHexMillisecondTime) < 2 Then strHexMillisecondTime = "0" & strHexMillisecondTime

            ' The deadline and the response timeout both allow 10000 plus 1000 per unit of the
            ' time value; for 11 that is 21000.
            Dim dtEndTurnTime As DateTime = Now.AddMilliseconds(10000 + (intNumberOfMillisecondsToTurn * 1000))

            '-------- issue turn command
            ftnHeroTurn = ftnHero_Communicate("GMD308" & strHexMillisecondTime, ">", 10000 + (intNumberOfMillisecondsToTurn * 1000))

            ' Polls GV each pass, with a 1000 timeout plus a 200 ms sleep, until the reply
            ' contains GotAHero, the deadline passes or shutdown starts.
            While InStr(ftnHero_Communicate("GV", ">", 1000), "GotAHero") = 0 And Now < dtEndTurnTime And boolShutDown = False

                Thread.Sleep(200)
                If boolDebugHero Then frmDebug.subWriteLogs(" Glitch ")

            End While

            ' After a short settle, the in-progress flag is cleared, the planned target becomes
            ' the bot pose, and HALT is recorded with start and target equal.
            subWait_ms(100)
            tmiMoveInfo.boolMoveCommandInProgress = False
            tbpBotPose = tbpTargetPosePlanned
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

            If boolDebugHero Then frmDebug.subWriteLogs(" ftnHeroTurn End ")

        Catch ex As Exception
            ftnHeroTurn = " COM ERROR"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnHeroTurn" & " :  " & ex.ToString)


        End Try


    End Function

    Public Function ftnHeroFwd(ByVal sngFwdDistance As Single) As String
        ' The result stays empty unless the move command's reply is assigned below; an exception
        ' logs the value reached so far and replaces it with COM ERROR.
        ftnHeroFwd = ""

        Try
            sngFwdDistance = sngFwdDistance

            '=======================START MOVING AHEAD
            Dim strHexDistance As String
            ' The distance is scaled first, so the hex amount, the dead-reckoned target and the
            ' timeouts all use the scaled value; 24 with a coefficient of 1 gives Hex(24) = 18.
            sngFwdDistance = sngFwdDistance * sngDistanceCorrectionCoeff_x1
            strHexDistance = Hex(Math.Round(Math.Abs(sngFwdDistance)))
            ' Single-digit results are padded, so 5 becomes 05; Math.Round rounds halves to even,
            ' so 2.5 becomes 2.
            If Len(strHexDistance) < 2 Then strHexDistance = "0" & strHexDistance

            '----- set direction for fwd or reverse
            '       NOTE that the "angle" reported by the encoders appears to be lowercase, but the settings must be uppercase for this to work
            Dim intEncoderAngle As Int32
            ' Motor 6's position reply is parsed as base 16; a reply holding anything but hex
            ' digits throws, and the move ends with COM ERROR before any motion command is sent.
            intEncoderAngle = Convert.ToInt32(ftnGetHeroPosition(6), 16)
            ' The Single bias is rounded into the Int32 target; with no bias the target is 73,
            ' sent as 49.
            Dim intEncoderTargetAngle As Int32 = 73 + sngSteeringBiasOffsetCorrection
            Dim strHexEncoder As String = Hex(intEncoderTargetAngle)

            ' The side the current reading falls on selects one of two prefixes; if it already
            ' equals the target, no steering command is sent.
            If intEncoderAngle < intEncoderTargetAngle Then
                ftnHero_Communicate("GMC3EC" & strHexEncoder, ">", 40000)

            ElseIf intEncoderAngle > intEncoderTargetAngle Then
                ftnHero_Communicate("GMC3E8" & strHexEncoder, ">", 40000)

            End If

            '------------------------ Save Starting Pose
            tbpTargetPosePlanned = ftnFwdDR(tbpBotPose, sngFwdDistance, True)
            ' Planning comes after the steering step and uses the scaled distance, so the planned
            ' pose reflects the corrected travel.
            tomTypeOfMovePlanned = TypeOfMove.FWD
            ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpTargetPosePlanned, True)

            '================ extra time to get started
            Dim dtmEndTime As DateTime = Now.AddMilliseconds(10000 + (Math.Abs(sngFwdDistance) * 1000))
            ' The sign picks the prefix and only the magnitude is encoded: -12 sends GMD30C0C and
            ' 12 sends GMD3080C, each with a 10000 + 12000 = 22000 timeout.
            If sngFwdDistance >= 0 Then
                ftnHeroFwd = ftnHero_Communicate("GMD308" & strHexDistance, ">", 10000 + (sngFwdDistance * 1000))
            Else
                ftnHeroFwd = ftnHero_Communicate("GMD30C" & strHexDistance, ">", 10000 + (Math.Abs(sngFwdDistance) * 1000))
            End If

            '========================== Wait until command completes
            While InStr(ftnHero_Communicate("GV", ">", 1000), "GotAHero") = 0 And Now < dtmEndTime And boolShutDown = False

                ' Same completion poll as in ftnHeroTurn: GV until GotAHero, the deadline or
                ' shutdown.
                Thread.Sleep(200)
                If boolDebugHero Then frmDebug.subWriteLogs(" Glitch ")

            End While

            subWait_ms(100)
            tmiMoveInfo.boolMoveCommandInProgress = False
            ' As with turns, the planned pose is adopted however the loop ended.
            tbpBotPose = tbpTargetPosePlanned

            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

            '=================== End Move Command =====================
            If boolDebugHero Then
                ' With debugging on, motor 8's position is read only so that ftnGetHeroPosition
                ' logs it.
                ftnGetHeroPosition(8)
                frmDebug.subWriteLogs(" ftnHeroFwd End ")
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnHeroFwd" & " :  " & ex.ToString)
            frmDebug.subWriteLogs("    sngFwdDistance =  " & sngFwdDistance)
            frmDebug.subWriteLogs("    ftnHeroFwd =  " & ftnHeroFwd)
            ftnHeroFwd = " COM ERROR"

        End Try

    End Function
    Private Function ftnStop(strParsedText() As String, strCommand As String) As String
        Try
            ' The pose is refreshed by dead reckoning before the halt command, so the stored pose
            ' reflects where the robot was when stop arrived.
            tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True) 'update bot pose with final position
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True)

            ' GH is sent with a 1000 timeout and its reply is ignored; the result is OK unless an
            ' exception occurs.
            ftnHero_Communicate("GH", ">", 1000)

            subWait_ms(500) 'Allow bot to stop

            ftnStop = "OK"
            ' Move info is written twice: with True before the halt and with False after the 500
            ' ms wait, the same True then False order the move functions use.
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)


        Catch ex As Exception
            ftnStop = " COM ERROR "
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnStop" & " :  " & ex.ToString)

        End Try

    End Function

    Public Function ftnGetHeroPosition(ByVal intMotorNumber As Integer) As String

        ' ERROR : is returned if the exchange throws; otherwise the raw reply to GP plus the motor
        ' number, such as GP6, is returned unparsed, and ftnHeroFwd reads it as hex.
        ftnGetHeroPosition = "ERROR :"

        Try

            ftnGetHeroPosition = ftnHero_Communicate("GP" & intMotorNumber.ToString, ">", 1000)

            '====================== Show Result
            If boolDebugHero Then frmDebug.subWriteLogs(" Position for Motor " & intMotorNumber & " = " & ftnGetHeroPosition)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnGetHeroPosition" & " :  " & ex.ToString)
            ftnGetHeroPosition = "ERROR :"

        End Try
    End Function
    Private Function ftnGetPose(strParsedText() As String) As String
        Dim tbpPosition As typeBotPose
        ftnGetPose = "ERROR :"

        Try
            ' The pose is recomputed by dead reckoning on each call and is not stored back into
            ' tbpBotPose.
            tbpPosition = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)
            ' The reply is OK followed by X, Y and orientation, separated by single spaces.
            ftnGetPose = "OK " & tbpPosition.Location.X.ToString & " " & tbpPosition.Location.Y.ToString & " " & tbpPosition.Orientation
            If boolDebugOdometry Then frmDebug.subWriteLogs("     ---------   ftnGetPose:  = " & ftnGetPose)

        Catch ex As Exception
            ' On failure the last stored pose is reported in the same OK format.
            ftnGetPose = "OK " & tbpBotPose.Location.X.ToString & " " & tbpBotPose.Location.Y.ToString & " " & tbpBotPose.Orientation
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnGetPose" & " :  " & ex.ToString)

        End Try

    End Function
    Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String

        ' The bumper reply is the fixed text 7, whatever the arguments.
        Return "7"

    End Function

    Private Function ftnSet(ByRef strParsedText() As String, ByRef strCommand As String) As String

        Try


            ' set accepts any arguments and replies with an empty string on both paths.
            ftnSet = ""

        Catch ex As Exception
            ftnSet = ""
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnSet" & " :  " & ex.ToString)

        End Try

    End Function
    Private Function ftnGetBattery(strParsedText() As String, ByRef strCommand As String) As String

        Try


            ' The voltage is not read from the robot: it is 12 when connected and 0 otherwise,
            ' formatted with one decimal, for example Bot: 12.0V.
            If boolBotConnected Then

                sngBotBatteryVoltage = 12

            Else
                sngBotBatteryVoltage = 0
            End If
            strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
            ' The same text is kept in the shared strStatusBotVoltage and returned.
            ftnGetBattery = strStatusBotVoltage
            If ftnGetBattery = "   ??   " And boolBotConnected Then ftnHeroCommand("play phrase 'No power'")
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnGetBattery" & " :  " & ex.ToString)
            ftnGetBattery = ""

        End Try

    End Function
    Private Function ftnGetAnalog(strParsedText() As String, ByRef strCommand As String) As String


        ' Analog input replies with an empty string.
        ftnGetAnalog = ""


    End Function

    Private Function ftnGetDigital() As Byte

        Try


            ' The string converts to the Byte return type as a hex literal, giving 255.
            ftnGetDigital = "&Hff"


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnGetDigital" & " :  " & ex.ToString)

        End Try

    End Function

    Private Function ftnSpeak(strCommand As String) As String

        Try

            ftnSpeak = "OK"
            Dim strCommandSplit() As String = strCommand.Split(" ")


            ' When muted nothing is spoken but OK is still returned; otherwise the whole command
            ' text, first word included, goes to subSpeak.
            If boolMute = True Then
                ftnSpeak = "OK"
            Else
                subSpeak(strCommand)
            End If

        Catch ex As Exception
            ftnSpeak = ""
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnSpeak" & " :  " & ex.ToString)

        End Try
    End Function

    Public Sub subHeroS19Download()
        Dim intLineCount As Integer
        Dim intLinesDownloaded As Integer
        Dim strUnit As String
        Dim srgS19File As StreamReader

        Try


            '------------------------ send Hero S19 file
            If Dir("GOTAHERO.S19") <> "" Then
                strStatusDriving = "Hero Downloading... "
                intLinesDownloaded = 0
                ' Lines are counted in a separate pass to scale the progress bar; an empty file
                ' skips the loop, so the count of 0 is never divided by.
                intLineCount = ftnLineCount("GOTAHERO.S19")
                strUnit = ""

                srgS19File = New StreamReader("GOTAHERO.S19")
                frmTorreRioTop.frmMain.pgbProgressBar1.Visible = True
                frmTorreRioTop.frmMain.pgbProgressBar1.Value = 0
                While srgS19File.Peek <> -1
                    ' ReadLine drops the line ending, so CRLF is added back before each record is
                    ' sent.
                    strUnit = srgS19File.ReadLine & vbCrLf
                    If boolDebugHero Then frmDebug.subWriteLogs(strUnit)
                    intLinesDownloaded += 1
                    ' This is the percentage of lines sent; for 200 lines, after 50 the bar shows
                    ' 25.
                    frmTorreRioTop.frmMain.pgbProgressBar1.Value = (intLinesDownloaded / intLineCount) * 100

                    ' An empty expected prompt and a 500 timeout are passed, and an 80 ms pause
                    ' separates records.
                    ftnHero_Communicate(strUnit, "", 500)
                    subWait_ms(80)
                End While
                srgS19File.Close()
                frmTorreRioTop.frmMain.pgbProgressBar1.Visible = False

            Else
                MsgBox(" ERROR:  File GOTAHERO.S19 is missing")
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "subHeroS19Download" & " :  " & ex.ToString)
            ' The reader is closed on failure too.
            If srgS19File IsNot Nothing Then srgS19File.Close()

        End Try


    End Sub

    Public Function ftnLineCount(strFileName As String) As Integer
        'Returns number of lines in specified file

        Try


            ' Counts lines by reading until ReadLine returns Nothing, so a trailing line ending
            ' adds no extra line; if opening fails, for example on a missing file, 0 is returned
            ' after logging.
            ftnLineCount = 0
            Dim strmFile As StreamReader = New StreamReader(strFileName)

            While strmFile.ReadLine Is Nothing = False
                ftnLineCount += 1
            End While

            strmFile.Close()




        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnLineCount" & " :  " & ex.ToString)

        End Try


    End Function

    Public Function ftnGetHeroScanVectors() As Boolean

        '================================= GET SONAR SCAN VECTORS


        Try


            Dim intAngle As Integer
            Dim strHeadAngle As String
            Dim intI As Integer


            ' In continuous mode, selected by the scanner form's checkbox, only the head angle is
            ' set and no sonar is read; the function still returns True.
            strStatusDriving = "Measuring Scan Vectors... "
            If classScanner.chkContinuous.Checked Then
                intHeadAngle = intScanAtBotAngleOffset + intScanOffsetDegrees
            Else


                ' Only every intBeamStep-th entry of indexes 0 to 639 is touched by the sweep.
                For intI = 0 To 639 Step intBeamStep
                    trvScanVectors(intI).sngRange_i = 0
                Next


                '---------------------rotate scanner and fire beams
                intHeadAngle = CInt(trvScanVectors(0).sngAngle)   'start with first beam

                ' A head-positioning command is sent with a 90000 timeout before the sweep starts,
                ' and then the ranges are cleared a second time.
                ftnHero_Communicate("GMC3C800H", ">", 90000)
                boolShowVectors = True


                '---------------clear ranges
                For intI = 0 To 639 Step intBeamStep
                    trvScanVectors(intI).sngRange_i = 0
                Next


                '---------------fire beams w/ moving
                For intI = 0 To 639 Step intBeamStep

                    'see if program is paused
                    subCheckForPause()

                    ' The status shows the beam index against intNumberOfBeams, not a count of
                    ' beams fired.
                    strStatusDriving = "Measuring Scan Vectors: " & intI & " / " & intNumberOfBeams
                    ' boolStop ends the sweep early, leaving later ranges at 0 and the head where
                    ' it stopped.
                    If boolStop Then Exit For

                    If intI <> 0 Then
                        ' Indexes 0 to 639 map linearly onto 0 to 194 with halves rounded to even:
                        ' 320 gives 97.15, so 97 or hex 61, and 639 gives 194 or hex C2. For index
                        ' 0, intAngle keeps its initial 0.
                        intAngle = CInt(intI * 194 / 639)
                    End If
                    strHeadAngle = Hex(intAngle).ToString
                    ' A single hex digit is padded, so index 10 gives 3 and is sent as GMC3CC03.
                    If Len(strHeadAngle) = 1 Then strHeadAngle = "0" & strHeadAngle

                    ftnHero_Communicate("GMC3CC" & strHeadAngle, ">", 3000)
                    ' intHeadAngle follows the beam's stored angle, not the computed hex value.
                    intHeadAngle = CInt(trvScanVectors(intI).sngAngle)



                    ' Each range is read after the head command's reply, once per beam.
                    trvScanVectors(intI).sngRange_i = ftnGetHeroSonarRange()

                Next

                '--------------- log sonar readings into debug window
                For intI = 0 To 639 Step intBeamStep
                    If boolDebugHero Then frmDebug.subWriteLogs("======= ftnGetHeroScanVectors: " & intI & " Range = " & trvScanVectors(intI).sngRange_i & " at " & trvScanVectors(intI).sngAngle & " degrees")
                Next

                '--------------------rotate sonar head back to front
                If boolStop = False Then
                    ' The head is returned only if the sweep was not stopped.
                    intHeadAngle = intScanAtBotAngleOffset + intScanOffsetDegrees
                    ftnHero_Communicate("GMC3C861H", ">", 60000)
                End If
            End If

            Return True

        Catch ex As Exception
            ' After a logged exception the function falls through and returns False, the Boolean
            ' default.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnGetHeroScanVectors" & " - " & ":  " & ex.ToString)

        End Try

    End Function

    Public Function ftnConvertHexStringToInteger(ByRef strHex As String, ByRef intDigits As Integer) As Integer

        Dim intI As Integer

        Try


            ftnConvertHexStringToInteger = 0

            ' Four zeros are appended so short replies still supply intDigits characters; strHex
            ' is ByRef, so the caller's string is changed too, and an empty reply becomes 0000 and
            ' converts to 0.
            strHex = strHex & "0000"

            ' Leading characters that are not uppercase hex digits, such as a prompt or a line
            ' break, are dropped one at a time while the string is longer than intDigits.
            While ftnConvertHexCharToInteger(Left(strHex, 1)) < 0 And Len(strHex) > intDigits
                ' Replace from position 1 with a count of 1 removes the first occurrence of the
                ' first character, which is that character itself.
                strHex = Replace(strHex, Left(strHex, 1), "", 1, 1)
            End While

            '-------------- convert string to hex number
            For intI = 1 To intDigits
                ' Accumulates in base 16 over exactly intDigits characters: a reply of 3C> becomes
                ' 3C>0000 and yields 3 * 16 + 12 = 60, and any non-hex character inside that range
                ' adds -1.
                ftnConvertHexStringToInteger = ftnConvertHexStringToInteger * 16
                ftnConvertHexCharToInteger(Mid(strHex, intI, 1))
                ftnConvertHexStringToInteger = ftnConvertHexStringToInteger + ftnConvertHexCharToInteger(Mid(strHex, intI, 1))
            Next intI

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnConvertHexStringToInteger" & " - " & ":  " & ex.ToString)

        End Try

    End Function
    Public Function ftnConvertHexCharToInteger(ByRef strHex As String) As Integer

        'Returns 0 to 15 value ( maximum value for a single character)

        Try


            ' Subtracting 48 puts 0 to 9 at 0 to 9 and A to F at 17 to 22, and 7 is then taken off
            ' the letters to give 10 to 15.
            ftnConvertHexCharToInteger = Asc(Left(strHex, 1)) - 48

            ' Anything else, including lowercase a to f and the punctuation between 9 and A, gives
            ' -1; an empty string throws inside Asc and returns 0 after logging.
            If ftnConvertHexCharToInteger < 0 Or ftnConvertHexCharToInteger > 22 Or (ftnConvertHexCharToInteger > 9 And ftnConvertHexCharToInteger < 17) Then
                ftnConvertHexCharToInteger = -1
            ElseIf ftnConvertHexCharToInteger > 9 Then
                ftnConvertHexCharToInteger = ftnConvertHexCharToInteger - 7
            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnConvertHexCharToInteger" & " - " & ":  " & ex.ToString)

        End Try

    End Function
    Private Function ftnGetHeroSonarRange() As Single
        ' Returns 0 when the Hero is not selected, when the reading is 255, or on an exception.
        ftnGetHeroSonarRange = 0

        Try

            Dim strResult As String


            '------------------
            If boolHeroSelected Then
                strResult = ftnHero_Communicate("GS", ">", 1000)
                ' Two hex digits of the GS reply are used, so readings run from 0 to 255.
                ftnGetHeroSonarRange = ftnConvertHexStringToInteger(strResult, 2)

                '--------------------convert value to inches
                '   measured distance in inches = 0.408 * hero reading + 3

                If ftnGetHeroSonarRange = 255 Then ftnGetHeroSonarRange = 0


                ' A reading of 60 gives 60 * 0.408 + 3 = 27.48, while a reading of 0 stays 0
                ' rather than becoming 3.
                If ftnGetHeroSonarRange > 0 Then ftnGetHeroSonarRange = CSng(ftnGetHeroSonarRange * 0.408 + 3)
                If boolDebugHero Then frmDebug.subWriteLogs(" ftnGetHeroSonarRange:  Range = " & ftnGetHeroSonarRange & " inches")

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnGetHeroSonarRange" & " :  " & ex.ToString)

        End Try

    End Function

End Module
