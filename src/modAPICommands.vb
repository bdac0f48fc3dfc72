#Region "Imports"

Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Threading.Thread
Imports Anki.Vector
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.UI
Imports Emgu.CV.Util
Imports TorreRio.modUtilities

#End Region

''' <summary>
''' Declares no fields of its own. Every flag, pose and setting the procedures below read or change
''' is declared elsewhere, so a change made here acts on state shared with the forms and threads
''' that use the same names.
''' </summary>
Module modAPICommands

    ''' <summary>
    ''' Speaks a status report built from global state. The "get status" command starts it on its
    ''' own thread, so its phrases and waits do not hold up the API reply.
    ''' </summary>
    Public Sub subStatusVoice()
        Try
            ' The battery command goes out before the thresholds below read sngBotBatteryVoltage.
            ' The percentage, by contrast, comes from the laptop's battery, not the robot's.
            ftnSendCommand("battery")
            If boolBotConnected And Not boolMute Then
                ' The fraction is scaled to percent and truncated by Int, so 0.738 becomes 73, not
                ' 74.
                Dim sngBotBatteryPercent As Single = Int(ftnLaptopBatteryLifePercent() * 100)
                If boolVectorSelected Then
                    ' The Vector thresholds are on a roughly 4 V scale. The first test that
                    ' matches wins, so either a low voltage or a low percentage drops the report
                    ' to the lower phrase. Example: at 4.1 V and 80%, the low and OK tests fail
                    ' (4.1 ≥ 4, 80 ≥ 75) and 4.1 < 4.2 matches, so "good" is spoken.
                    If sngBotBatteryVoltage < 3.8 Or sngBotBatteryPercent < 40 Then
                        subSpeak("play phrase 'Battery level is low'")
                    ElseIf sngBotBatteryVoltage < 4 Or sngBotBatteryPercent < 75 Then
                        subSpeak("play phrase 'Battery level is OK'")
                    ElseIf sngBotBatteryVoltage < 4.2 Or sngBotBatteryPercent < 90 Then
                        subSpeak("play phrase 'Battery level is good'")
                    Else
                        subSpeak("play phrase 'Battery is full'")
                    End If
                Else
                    ' The same four-step ladder runs on a roughly 12 V scale for other robots.
                    ' Example: 11.8 V at 95% skips the first two tests and matches 11.8 < 11.9,
                    ' giving "good". At 11.5 V the second test matches, giving "OK" even at 95%.
                    If sngBotBatteryVoltage < 11.4 Or sngBotBatteryPercent < 40 Then
                        subSpeak("play phrase 'Battery level is low'")
                    ElseIf sngBotBatteryVoltage < 11.6 Or sngBotBatteryPercent < 75 Then
                        subSpeak("play phrase 'Battery level is OK'")
                    ElseIf sngBotBatteryVoltage < 11.9 Or sngBotBatteryPercent < 90 Then
                        subSpeak("play phrase 'Battery level is good'")
                    Else
                        subSpeak("play phrase 'Battery is full'")
                    End If
                End If

                ' The 300 ms pause separates the battery phrase from the list of connected
                ' devices.
                subWait_ms(300)
                If boolURGConnected Then subSpeak("play phrase 'Range Scanner connected.'")
                If boolKinectConnected Then subSpeak("play phrase Kinect connected.'")
                If frmArm.boolArmConnected Then subSpeak("play phrase Arm connected.'")
                If classRccClient.Connected Then subSpeak("play phrase R C C connected'")

                ' At most one activity phrase is spoken, because the ElseIf chain stops at the
                ' first match. Being at, or flagged at, the dock comes before docking, picking up
                ' and driving. The mode phrases after the chain are independent, so several can be
                ' spoken together.
                If ftnCoordinatesEqual(tbpBotPose.Location, tmcDock) Or boolDocked Then
                    subSpeak("play phrase 'I am at my docking station.'")
                ElseIf boolDockMode Then
                    subSpeak("play phrase 'I am docking'")
                ElseIf frmArm.boolGetObjectBusy Then
                    subSpeak("play phrase 'I am picking up an object.'")
                ElseIf boolDrivingToDestination Then
                    subSpeak("play phrase 'I am driving to destination.'")
                End If
                If boolGuardMode Then subSpeak("play phrase 'I am in Guard Mode.'")
                If boolFollowMode Then subSpeak("play phrase 'I am in Follow Mode.'")
                If ftnIAmLost(tbpBotPose) Then subSpeak("play phrase 'I am lost.'")
                If boolPatrolMode Then subSpeak("play phrase 'I am in Patrol Mode.'")
            Else
                ' Without a hardware connection, only this phrase and possibly the pause phrase
                ' are spoken, although the battery command has already been sent.
                subSpeak("play phrase 'I am not connected to my hardware.'")
            End If
            ' Pause is tested outside the connection check, so it is reported whether or not the
            ' hardware is connected.
            If boolPause Then subSpeak("play phrase 'I am in pause mode.'")
        Catch ex As Exception
            ' An exception ends the spoken report at the failing step and is only logged. Nothing
            ' is returned to any caller.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subStatusVoice :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the multi-line text returned by "get status full". It writes one "Name = value" line
    ''' per item, separated by vbCrLf, covering pose, connections, modes, arm angles, an obstacle
    ''' vector and arm coordinates.
    ''' </summary>
    Public Function ftnStatusFull() As String
        Dim strAPIMessage As String
        Try
            strAPIMessage = ""
            ' Sends the battery command as the spoken report does. The percentage below is again
            ' the laptop's, truncated to a whole percent.
            ftnSendCommand("battery")
            Dim sngBotBatteryPercent As Single = Int(ftnLaptopBatteryLifePercent() * 100)
            ' Orientation and its uncertainty go through CShort, which rounds to whole degrees
            ' (45.6 becomes 46). Location values are written as stored.
            strAPIMessage = "Pose = " & tbpBotPose.Location.X & ", " & tbpBotPose.Location.Y & " +/- " & tbpBotPose.LocationUncertainty.X & ", " & tbpBotPose.LocationUncertainty.Y & " at " &
                            CShort(tbpBotPose.Orientation) & " +/- " & CShort(tbpBotPose.OrientationUncertainty) & " degrees" & vbCrLf
            strAPIMessage = strAPIMessage & "Connected To Hardware = " & boolBotConnected & vbCrLf
            strAPIMessage = strAPIMessage & "Battery Percentage = " & sngBotBatteryPercent & vbCrLf
            strAPIMessage = strAPIMessage & "Moving = " & tmiMoveInfo.boolBotIsMoving & vbCrLf
            strAPIMessage = strAPIMessage & "URG Connected = " & boolURGConnected & vbCrLf
            strAPIMessage = strAPIMessage & "Kinect Connected = " & boolKinectConnected & vbCrLf
            strAPIMessage = strAPIMessage & "Arm Connected = " & frmArm.boolArmConnected & vbCrLf
            strAPIMessage = strAPIMessage & "RCC Connected = " & classRccClient.Connected & vbCrLf
            strAPIMessage = strAPIMessage & "Docking Mode = " & boolDockMode & vbCrLf
            strAPIMessage = strAPIMessage & "Get Object Mode = " & frmArm.boolGetObjectBusy & vbCrLf
            strAPIMessage = strAPIMessage & "Driving To Mode = " & boolDrivingToDestination & vbCrLf
            strAPIMessage = strAPIMessage & "Guard Mode = " & boolGuardMode & vbCrLf
            strAPIMessage = strAPIMessage & "Follow Mode = " & boolFollowMode & vbCrLf
            strAPIMessage = strAPIMessage & "Pause Mode = " & boolPause & vbCrLf
            strAPIMessage = strAPIMessage & "Arm Moving = " & frmArm.boolArmMoving & vbCrLf
            strAPIMessage = strAPIMessage & "Shoulder Angle = " & frmArm.taaArmAngles.sngShoulder & vbCrLf
            strAPIMessage = strAPIMessage & "Elbow Angle = " & frmArm.taaArmAngles.sngElbow & vbCrLf
            strAPIMessage = strAPIMessage & "Wrist Angle = " & frmArm.taaArmAngles.sngWrist & vbCrLf
            strAPIMessage = strAPIMessage & "Wrist Rotate Angle = " & frmArm.taaArmAngles.sngWristRotate & vbCrLf
            strAPIMessage = strAPIMessage & "Gripper Angle = " & frmArm.taaArmAngles.sngGripperOpening & vbCrLf
            ' The obstacle test uses a second pose: the location ftnLocationFromEstimatedPose
            ' gives for the current pose with arguments 0 and 30, kept at the current orientation.
            ' That pose and the current pose go to ftnObstacleVectorTop for a forward move, and
            ' its range and angle are reported.
            Dim tbpObstaclePose As typeBotPose = ftnConvertToPose(ftnLocationFromEstimatedPose(tbpBotPose, 0, 30), tbpBotPose.Orientation)
            Dim tr As typeRangeVector = ftnObstacleVectorTop(tbpBotPose, TypeOfMove.FWD, tbpBotPose, tbpObstaclePose)
            strAPIMessage = strAPIMessage & "Obstacle Vector = " & tr.sngRange_i & " at " & tr.sngAngle & " degrees." & vbCrLf
            strAPIMessage = strAPIMessage & "Gripper Coordinates (Y,Z) = " & frmArm.tjcJointCoordinates.tpcGripperEnd.Y &
                            ", " & frmArm.tjcJointCoordinates.tpcGripperEnd.Z & vbCrLf
            strAPIMessage = strAPIMessage & "Object Coordinates (X,Y,Z) = " & frmArm.tpcPointLocate.X &
                            ", " & frmArm.tpcPointLocate.Y & ", " & frmArm.tpcPointLocate.Z & vbCrLf
            strAPIMessage = strAPIMessage & "Patrol Mode = " & boolPatrolMode & vbCrLf
        Catch ex As Exception
            ' If a step throws, the exception is logged and the text built so far is returned. A
            ' caller can therefore receive a report cut short at the failing item.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnStatusFull :  " & ex.ToString)
        End Try
        Return strAPIMessage
    End Function

    ''' <summary>
    ''' Turns a command word into an integer, trying digits first and number words second. Val reads
    ''' leading digits ("12" or "12cm" give 12), and the Double is rounded on assignment. A word Val
    ''' reads as 0 is then looked up from "zero" to "twelve". Unknown words, "*" padding and empty
    ''' strings return 0, which the callers' "&gt; 0" and "&lt;&gt; 0" tests treat as no number. The
    ''' ByRef argument is not changed.
    ''' </summary>
    Public Function ftnStringToNumber(ByRef strNumber As String) As Integer
        Dim intNumber As Integer = Val(strNumber)
        If intNumber = 0 Then
            Select Case strNumber
                Case "zero"
                    intNumber = 0
                Case "one"
                    intNumber = 1
                Case "two"
                    intNumber = 2
                ' "to" and "too" also give 2, so "pick up too" is read as pick up 2.
                Case "to"
                    intNumber = 2
                Case "too"
                    intNumber = 2
                Case "three"
                    intNumber = 3
                Case "four"
                    intNumber = 4
                Case "five"
                    intNumber = 5
                Case "six"
                    intNumber = 6
                Case "seven"
                    intNumber = 7
                Case "eight"
                    intNumber = 8
                Case "nine"
                    intNumber = 9
                Case "ten"
                    intNumber = 10
                Case "eleven"
                    intNumber = 11
                Case "twelve"
                    intNumber = 12
            End Select
        End If
        ' Negative digits survive ("-5" gives -5), because only a result of exactly 0 reaches the
        ' word lookup.
        Return intNumber
    End Function

    ''' <summary>
    ''' Resolves a batch-file name to a full path inside the current directory. It returns "" when
    ''' the file is missing, the path leaves that directory, or the path cannot be built.
    ''' </summary>
    Private Function ftnBatchFilePath(strName As String) As String
        Try
            Dim strBase As String = Path.GetFullPath(Directory.GetCurrentDirectory())
            ' The trailing separator makes the prefix test below exact. Without it, a base of
            ' C:\bot would also accept C:\bot2\x.bat.
            If Not strBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then strBase &= Path.DirectorySeparatorChar
            ' GetFullPath collapses "." and ".." segments, so "..\x" under C:\bot\ becomes
            ' C:\x.bat and fails the prefix test. A rooted name replaces the base in Path.Combine
            ' and also fails unless it lies inside the base. Example: "backup" gives
            ' C:\bot\backup.bat, which is returned only if that file exists.
            Dim strFull As String = Path.GetFullPath(Path.Combine(strBase, strName & ".bat"))
            If strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(strFull) Then Return strFull
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBatchFilePath :  " & ex.ToString)
        End Try
        ' A failed check and an exception both end here with "", which the batchfile command
        ' treats as not found.
        Return ""
    End Function

    ''' <summary>
    ''' Parses one API request, either an HTTP POST line or a plain space-separated line, checks the
    ''' password in the first word and dispatches on the words after it. Most commands only set a
    ''' flag or start a thread and reply at once. A few build reply text, and the awaited describe,
    ''' detect, who-am-i and find commands hold the reply until they finish.
    ''' </summary>
    Public Async Function ftnAPICommands(strAPIMessage As String) As Task(Of String)
        Dim result As String = ""
        Try
            frmDebug.subWriteLogs(Now & " >>>>>>>>>>>>>>>>>>>  API Command Received: " & strAPIMessage)
            ' Requests arriving off the UI thread are not processed; the empty result is logged
            ' and returned. From here on, the method starts on the UI thread.
            If frmTorreRioTop.frmMain.InvokeRequired Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAPICommands :  strAPIMessage =  " & result)
                Return result
            End If
            ' strHTML keeps the request untouched for error replies and logs, while strAPIMessage
            ' is cut and rewritten below.
            Dim strHTML As String = strAPIMessage

            Dim strCommand As String = ""
            ' The four carriage returns make the split below yield at least five elements, so
            ' strWords has slots to reuse even for a one-line request.
            strAPIMessage &=
                "" & vbCr & vbCr & vbCr & vbCr    '---> To cover short commands --------
            ' Only the first line is kept. For HTTP that is the request line, which carries the
            ' query text the POST branch parses.
            Dim strWords() As String = strAPIMessage.Split(vbCr)
            strAPIMessage = strWords(0)
            ' InStr returns a position, and any non-zero position counts as True. So "POST"
            ' anywhere in the first line selects this branch; the test is case-sensitive and runs
            ' before lowercasing.
            If InStr(strAPIMessage, "POST") Then
                strAPIMessage = LCase(strAPIMessage)
                ' Encoded spaces become "&=", so each space-separated word turns into a value of
                ' its own. The second replace folds "=&=" into "&=", so a word that directly
                ' follows "=" is not preceded by an empty value.
                strAPIMessage = Replace(strAPIMessage, "%20", "&=")
                strAPIMessage = Replace(strAPIMessage, "=&=", "&=")
                Dim W As Integer = 0
                ' Each pass cuts the text up to and including the next "=", then keeps the
                ' characters before the next "&" as one word. Example: "post
                ' /?cmd=pass%20forward%2010& http/1.1" becomes "...cmd=pass&=forward&=10& ...",
                ' giving "pass", "forward" and "10". A value with no "&" after it yields "",
                ' because Math.Max turns the -1 length into 0. More words than strWords has slots
                ' throw, and the handler ends the call.
                Do While InStr(strAPIMessage, "=") <> 0 And Not boolShutDown
                    strAPIMessage = Mid(strAPIMessage, InStr(strAPIMessage, "=") + 1)
                    strWords(W) = Left(strAPIMessage, Math.Max(InStr(strAPIMessage, "&") - 1, 0))
                    ' strCommand gathers each word with a leading space, so it starts with a
                    ' space. The speak and transmit branches trim it before cutting.
                    strCommand &= " " & strWords(W)
                    W += 1
                Loop
                ' Slots from the last parsed word up to, but not including, the upper bound are
                ' set to "*". Later word tests then compare against padding rather than leftover
                ' request lines.
                Do While W < strWords.GetUpperBound(0) And Not boolShutDown
                    strWords(W) = "*"
                    W += 1
                Loop
            Else
                ' This is the plain-text form, as used for voice; the status line shows the
                ' message before padding.
                strStatusAPIMessage = "API: " & strAPIMessage
                ' Eight " *" words are appended, so even a lone password splits into indexes 0 to
                ' 8, the highest index any command reads ("set pose" reads word 8). Example: "pass
                ' get pose" splits into "pass", "get", "pose", then "*" in slots 3 to 10.
                strAPIMessage &= " * " & "* " & "* " & "* " & "* " & "* " & "* " & "* "       '---> To cover short commands ---
                strWords = strAPIMessage.Split(vbCr)
                strCommand = strWords(0)
                ' The split is at single spaces. Doubled spaces produce empty words, which push
                ' later words up one index.
                strWords = strWords(0).Split(" ")     '---> Voice
            End If

            frmDebug.subWriteLogs(ftnElapsedTimeS() & ":   ------------------------ftnAPICommands:  " & strCommand)
            ' The password must equal the first word exactly. In the POST form the line was
            ' lowercased first, so the comparison is made in lower case there.
            If strWords(0) = strApiPassword Then
                result = ""
                ' Word 1 selects the command. Branches are tested in order and the first match
                ' wins, which is why longer forms such as "back up" are tested before "back".
                If strWords(1) = "API_Timeout" Then
                    result = "API Timeout" & vbCrLf
                ElseIf strWords(1) = "" Then
                    'NOP ---> To stop error message when processing "strAPIMessage.Split(vbCr)"
                ElseIf strWords(1) = "speak" Then
                    ' Only the leading password and command word go: the phrase is spoken whole
                    strCommand = "play phrase " & Mid(strCommand.TrimStart(), Len(strWords(0) & strWords(1)) + 2)
                    ' The Mid start is the length of the password plus the command word plus 2,
                    ' which lands on the space after the command word. Example: "pass speak hello"
                    ' gives " hello", so "play phrase  hello" is passed on. The "*" padding is
                    ' then stripped, leaving only trailing spaces.
                    strCommand = strCommand.Replace("*", "")
                    subSpeak(strCommand)
                Else
                    ' A right turn subtracts the given degrees from the heading and a left turn
                    ' adds them; the result goes through ftnConvertTo360. Example: at 10 degrees,
                    ' "turn right 30" hands 10 − 30 = −20 to ftnConvertTo360. Val reads only
                    ' digits, so a spelled-out angle turns by 0.
                    If strWords(1) = "turn" And strWords(2) = "right" Then
                        frmDebug.subWriteLogs("API Command Received: turn right " & strWords(3))
                        ' Each motion branch clears boolStop first, undoing an earlier "stop"
                        ' command that set it to True.
                        boolStop = False
                        tbpBotPose = ftnBotTurn(tbpBotPose, False, ftnConvertToPose(tbpBotPose.Location, ftnConvertTo360(tbpBotPose.Orientation - CSng(Val(strWords(3))))))
                    ElseIf strWords(1) = "turn" And strWords(2) = "left" Then
                        frmDebug.subWriteLogs("API Command Received: turn left " & strWords(3))
                        boolStop = False
                        tbpBotPose = ftnBotTurn(tbpBotPose, False, ftnConvertToPose(tbpBotPose.Location, ftnConvertTo360(tbpBotPose.Orientation + CSng(Val(strWords(3))))))
                    ElseIf strWords(1) = "forward" Then
                        ' The distance goes through Val, not ftnStringToNumber. So "forward 10"
                        ' moves 10 while "forward ten" moves 0, and negative numbers pass through
                        ' unchanged.
                        frmDebug.subWriteLogs("API Command Received: forward " & strWords(2))
                        boolStop = False
                        tbpBotPose = ftnBotFwdDistance(tbpBotPose, Val(strWords(2)))
                    ElseIf strWords(1) = "come" And strWords(2) = "closer" Or strWords(1) = "go" And strWords(2) = "closer" Then
                        ' And binds tighter than Or, so either "come closer" or "go closer"
                        ' matches. Both move a fixed 8 forward; "back up" below moves the same 8
                        ' back.
                        frmDebug.subWriteLogs("API Command Received: go closer")
                        boolStop = False
                        tbpBotPose = ftnBotFwdDistance(tbpBotPose, 8)
                    ElseIf strWords(1) = "back" And strWords(2) = "up" Then
                        frmDebug.subWriteLogs("API Command Received: back up")
                        boolStop = False
                        tbpBotPose = ftnBotFwdDistance(tbpBotPose, -8)
                    ElseIf strWords(1) = "back" Then
                        ' "back 20" becomes a forward move of −20. "back up" is caught by the
                        ' branch above, so "up" does not reach Val here.
                        frmDebug.subWriteLogs("API Command Received: back " & strWords(2))
                        boolStop = False
                        tbpBotPose = ftnBotFwdDistance(tbpBotPose, -CSng(Val(strWords(2))))
                    ElseIf strWords(1) = "home" Then
                        ' The arm commands only set request flags on frmArm and return at once.
                        ' The reply says nothing about whether the arm moved.
                        frmDebug.subWriteLogs("API Command Received: home")
                        boolStop = False
                        frmArm.boolHomeArmAPI = True
                    ElseIf strWords(1) = "open" Then
                        frmDebug.subWriteLogs("API Command Received: open")
                        boolStop = False
                        frmArm.boolOpenGripperAPI = True
                    ElseIf strWords(1) = "close" Or strWords(1) = "grip" Or strWords(1) = "clothes" Then
                        ' "grip" and "clothes" are accepted as forms of "close".
                        frmDebug.subWriteLogs("API Command Received: close")
                        boolStop = False
                        frmArm.boolCloseGripperAPI = True
                    ElseIf strWords(1) = "pick" And strWords(2) = "up" And ftnStringToNumber(strWords(3)) > 0 Then
                        ' The object number must parse to a positive value. On a Vector it is the
                        ' thread argument to ftnVectorDriveToAndPickUp. Otherwise it is stored in
                        ' intXAPI before boolPickUpAPI is set, so the number is in place when the
                        ' flag is seen.
                        frmDebug.subWriteLogs("API Command Received: pick up " & strWords(3))
                        boolStop = False
                        If boolVectorSelected Then
                            Dim thVectorDriveToAndPickUp As New System.Threading.Thread(AddressOf ftnVectorDriveToAndPickUp)
                            thVectorDriveToAndPickUp.Start(ftnStringToNumber(strWords(3)))
                        Else
                            If Not frmArm.boolEnableArm Then
                                'floating window not available ---> Not do anything but provide feedback
                                subSpeak("play phrase 'I cannot.' ")
                                subSpeak("play phrase 'I dont have an arm.' ")
                            Else
                                frmArm.intXAPI = ftnStringToNumber(strWords(3))
                                frmArm.boolPickUpAPI = True
                            End If
                        End If
                    ElseIf strWords(1) = "put" And strWords(2) = "down" Then
                        ' No number test guards this branch. So "put down" with no number sends
                        ' "putdown 0" on a Vector, or stores 0 for the arm.
                        frmDebug.subWriteLogs("API Command Received: put down " & strWords(3))
                        boolStop = False
                        If boolVectorSelected Then
                            Dim thVectorCommand As New System.Threading.Thread(AddressOf ftnVectorCommand)
                            thVectorCommand.Start("putdown " & ftnStringToNumber(strWords(3)))
                        Else
                            If Not frmArm.boolEnableArm Then
                                'floating window not available ---> Not do anything but provide feedback
                                subSpeak("play phrase 'I cannot.' ")
                                subSpeak("play phrase 'I dont have an arm.' ")
                            Else
                                frmArm.intXAPI = ftnStringToNumber(strWords(3))
                                frmArm.boolPutDownAPI = True
                            End If
                        End If
                    ElseIf strWords(1) = "pull" And ftnStringToNumber(strWords(2)) > 0 Then
                        ' "pull" takes its number from word 2, not word 3, and needs the arm;
                        ' there is no Vector path.
                        frmDebug.subWriteLogs("API Command Received: pick up " & strWords(3))
                        boolStop = False
                        If Not frmArm.boolEnableArm Then
                            'floating window not available ---> Not do anything but provide feedback
                            subSpeak("play phrase 'I cannot.' ")
                            subSpeak("play phrase 'I dont have an arm.' ")
                        Else
                            frmArm.intXAPI = ftnStringToNumber(strWords(2))
                            frmArm.boolPullAPI = True
                        End If
                    ElseIf strWords(1) = "up" And ftnStringToNumber(strWords(2)) <> 0 Then      '---> to avoid "park up the car!!!"  :-)
                        ' <> 0 lets negative numbers through, unlike the "> 0" tests of pick up
                        ' and pull. On a Vector the number is sent in an "armup" command;
                        ' otherwise it goes through intXAPI and boolArmUp.
                        boolStop = False
                        frmDebug.subWriteLogs("API Command Received: up " & strWords(2))
                        If boolVectorSelected Then
                            ftnSendCommand("armup " & ftnStringToNumber(strWords(2)).ToString)
                        Else
                            If Not frmArm.boolEnableArm Then
                                'floating window not available ---> Not do anything but provide feedback
                                subSpeak("play phrase 'I cannot.' ")
                                subSpeak("play phrase 'I dont have an arm.' ")
                            Else
                                frmArm.intXAPI = ftnStringToNumber(strWords(2))
                                frmArm.boolArmUp = True
                            End If
                        End If
                    ElseIf strWords(1) = "down" And ftnStringToNumber(strWords(2)) <> 0 Then    '---> to avoid "down boy!!!"  :-)
                        ' Works like "up", using "armdn" and boolArmDown.
                        frmDebug.subWriteLogs("API Command Received: down " & strWords(2))
                        boolStop = False
                        If boolVectorSelected Then
                            ftnSendCommand("armdn " & ftnStringToNumber(strWords(2)).ToString)
                        Else
                            If Not frmArm.boolEnableArm Then
                                'floating window not available ---> Not do anything but provide feedback
                                subSpeak("play phrase 'I cannot.' ")
                                subSpeak("play phrase 'I dont have an arm.' ")
                            Else
                                frmArm.intXAPI = ftnStringToNumber(strWords(2))
                                frmArm.boolArmDown = True
                            End If
                        End If
                    ElseIf strWords(1) = "in" And ftnStringToNumber(strWords(2)) > 0 Then
                        ' "in" reuses intXAPI but raises boolMoveToNewAnglesAPI, the same flag
                        ' that "arm angles" raises.
                        frmDebug.subWriteLogs("API Command Received: in " & strWords(2))
                        If Not frmArm.boolEnableArm Then
                            'floating window not available ---> Not do anything but provide feedback
                            subSpeak("play phrase 'I cannot.' ")
                            subSpeak("play phrase 'I dont have an arm.' ")
                        Else
                            boolStop = False
                            frmArm.intXAPI = ftnStringToNumber(strWords(2))
                            frmArm.boolMoveToNewAnglesAPI = True
                        End If
                    ElseIf strWords(1) = "out" And ftnStringToNumber(strWords(2)) > 0 Then
                        ' "out" stores the number and raises boolArmOut. boolStop is cleared even
                        ' when there is no arm.
                        boolStop = False
                        frmDebug.subWriteLogs("API Command Received: out " & strWords(2))
                        If Not frmArm.boolEnableArm Then
                            'floating window not available ---> Not do anything but provide feedback
                            subSpeak("play phrase 'I cannot.' ")
                            subSpeak("play phrase 'I dont have an arm.' ")
                        Else
                            frmArm.intXAPI = ftnStringToNumber(strWords(2))
                            frmArm.boolArmOut = True
                        End If
                    ElseIf strWords(1) = "arm" And strWords(2) = "angles" Then
                        ' Words 3 to 7 are the shoulder, elbow, wrist-rotate, wrist and gripper
                        ' values, in that order (wrist-rotate before wrist). Each string converts
                        ' to Single on assignment. A missing value, left as "*", throws, and the
                        ' handler ends the call before boolMoveToNewAnglesAPI is set; earlier
                        ' angles may already be written.
                        boolStop = False
                        frmDebug.subWriteLogs("API Command Received: arm angles " & strWords(3))
                        If Not frmArm.boolEnableArm Then
                            'floating window not available ---> Not do anything but provide feedback
                            subSpeak("play phrase 'I cannot.' ")
                            subSpeak("play phrase 'I dont have an arm.' ")
                        Else
                            frmArm.taaNewArmAnglesAPI.sngShoulder = strWords(3)
                            frmArm.taaNewArmAnglesAPI.sngElbow = strWords(4)
                            frmArm.taaNewArmAnglesAPI.sngWristRotate = strWords(5)
                            frmArm.taaNewArmAnglesAPI.sngWrist = strWords(6)
                            frmArm.taaNewArmAnglesAPI.sngGripperOpening = strWords(7)
                            frmArm.boolMoveToNewAnglesAPI = True
                        End If
                    ElseIf strWords(1) = "set" And strWords(2) = "diameter" And ftnStringToNumber(strWords(3)) > 0 Then
                        ' The new diameter is stored, derived variables are recalculated, and then
                        ' the map arrays are rebuilt from intBestParticle, in that order. "set
                        ' diameter 0" fails the test above and ends in the unrecognized-command
                        ' reply.
                        sngBotDiameter_i = ftnStringToNumber(strWords(3))
                        subRecalculateVariables()
                        subConvertMapToArrays(intBestParticle)
                    ElseIf strWords(1) = "set" And strWords(2) = "ltime" And ftnStringToNumber(strWords(3)) > 0 Then
                        ' ltime and offset accept only positive whole numbers. Other values fall
                        ' through to the unrecognized-command reply.
                        sngLocalizationTime = ftnStringToNumber(strWords(3))
                    ElseIf strWords(1) = "set" And strWords(2) = "offset" And ftnStringToNumber(strWords(3)) > 0 Then
                        sngCameraOffset = ftnStringToNumber(strWords(3))
                    ElseIf strWords(1) = "set" And strWords(2) = "simulated" And (strWords(3) = "true" Or strWords(3) = "false") Then
                        ' Only "true" or "false" pass the test, and the string is converted to
                        ' Boolean on assignment.
                        boolSimulatedMovement = strWords(3)
                    ElseIf strWords(1) = "set" And strWords(2) = "velocity" Then
                        ' There is no range test here, so a word that is not a number stores and
                        ' sends a velocity of 0. Derived variables are recalculated before the
                        ' command is sent.
                        sngBotLinearVelocity_cmps = ftnStringToNumber(strWords(3))
                        subRecalculateVariables()
                        ftnSendCommand("set linear velocity " & sngBotLinearVelocity_cmps)
                    ElseIf strWords(1) = "set" And strWords(2) = "angular" And strWords(3) = "velocity" Then
                        ' The angular form reads its number from word 4, after "angular velocity".
                        sngBotAngularVelocity_dps = ftnStringToNumber(strWords(4))
                        subRecalculateVariables()
                        ftnSendCommand("set angular velocity " & sngBotAngularVelocity_dps)
                    ElseIf strWords(1) = "set" And strWords(2) = "pose" Then
                        ' Each field is written only when its number is 0 or more, so −1 keeps the
                        ' current value, while padding and non-numbers read as 0 and do overwrite.
                        ' Example: "set pose 100 200 -1 -1 90 -1" changes X, Y and orientation and
                        ' keeps both uncertainties.
                        frmDebug.subWriteLogs("API Command Received: set pose " & strWords(3) & " " & strWords(4) & " " & strWords(5) & " " & strWords(6) & " " & strWords(7) & " " & strWords(8))
                        If ftnStringToNumber(strWords(3)) >= 0 Then tbpBotPose.Location.X = Int(ftnStringToNumber(strWords(3)))
                        If ftnStringToNumber(strWords(4)) >= 0 Then tbpBotPose.Location.Y = Int(ftnStringToNumber(strWords(4)))
                        If ftnStringToNumber(strWords(5)) >= 0 Then tbpBotPose.LocationUncertainty.X = Int(ftnStringToNumber(strWords(5)))
                        If ftnStringToNumber(strWords(6)) >= 0 Then tbpBotPose.LocationUncertainty.Y = Int(ftnStringToNumber(strWords(6)))
                        If ftnStringToNumber(strWords(7)) >= 0 Then tbpBotPose.Orientation = Int(ftnStringToNumber(strWords(7)))
                        If ftnStringToNumber(strWords(8)) >= 0 Then tbpBotPose.OrientationUncertainty = Int(ftnStringToNumber(strWords(8)))
                    ElseIf strWords(1) = "set" And strWords(2) = "orientation" And ftnStringToNumber(strWords(3)) >= 0 And Val(strWords(4)) >= 0 Then
                        ' Word 3 is the heading and word 4 its uncertainty. In SLAM mode both are
                        ' written regardless. Otherwise they are written only when no drive and no
                        ' unfinished, unpaused docking is under way, and the new uncertainty is no
                        ' larger than the current one. Example: with a current uncertainty of 20,
                        ' "set orientation 90 10" is accepted and "set orientation 90 30" is
                        ' ignored.
                        frmDebug.subWriteLogs("API Command Received: set pose " & strWords(3) & strWords(4))
                        Dim intOrientationUncertaintyDegrees As Integer = Int(ftnStringToNumber(strWords(4)))
                        If boolSlamMode Then
                            tbpBotPose.Orientation = ftnConvertTo360(CShort(ftnStringToNumber(strWords(3))))
                            tbpBotPose.OrientationUncertainty = intOrientationUncertaintyDegrees
                        End If
                        If Not (boolDrivingToDestination Or (boolDockMode And Not boolDocked And Not boolPause)) AndAlso
                            intOrientationUncertaintyDegrees <= tbpBotPose.OrientationUncertainty Then
                            tbpBotPose.OrientationUncertainty = intOrientationUncertaintyDegrees
                            tbpBotPose.Orientation = ftnConvertTo360(CShort(ftnStringToNumber(strWords(3))))
                        End If
                    ElseIf strWords(2) = "destination" Then
                        ' This branch matches any message whose word 2 is "destination", and a
                        ' negative coordinate keeps the old value. The location is clamped by
                        ' ftnCheckMapArrayLimits before the driving thread starts. The reply
                        ' returns without waiting for the drive.
                        frmDebug.subWriteLogs("API Command Received: set destination " & strWords(3) & " " & strWords(4))
                        If ftnStringToNumber(strWords(3)) >= 0 Then tbpDestination.Location.X = Int(ftnStringToNumber(strWords(3)))
                        If ftnStringToNumber(strWords(4)) >= 0 Then tbpDestination.Location.Y = Int(ftnStringToNumber(strWords(4)))
                        frmDebug.subWriteCoordinate("API Command : tbpDestination = ", tbpDestination.Location)
                        tbpDestination.Location = ftnCheckMapArrayLimits(tbpDestination.Location)
                        tbpDestination.Orientation = 999
                        boolStop = False
                        subSpeak("play phrase 'on my way' ")
                        Dim thDriveToDestination As New Threading.Thread(AddressOf ftnDriveToUserChosenDestination)
                        thDriveToDestination.Start()
                    ElseIf strWords(1) = "dock" Or strWords(1) = "recharge" Or strWords(1) = "get" And strWords(2) = "some" And strWords(3) = "rest" Or strWords(1) = "go" And strWords(2) = "home" Then
                        ' With And binding tighter, the chain accepts "dock", "recharge", "get
                        ' some rest" and "go home". boolDockMode is set before the docking thread
                        ' starts, so the full status report shows docking at once.
                        frmDebug.subWriteLogs("API Command Received: recharge ")
                        boolDockMode = True
                        boolStop = False
                        Dim thDock As New System.Threading.Thread(AddressOf frmDock.subDock)
                        thDock.Start()
                    ElseIf strWords(1) = "localize" Or strWords(1) = "localized" Then
                        ' This command runs inside the request. It sends "events", localizes, and
                        ' replies with "Pose = " followed by X, Y, their uncertainties, the
                        ' orientation and the orientation uncertainty, separated by spaces.
                        frmDebug.subWriteLogs("API Command Received: localize ")
                        ftnSendCommand("events")
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                        result = "Pose = " & tbpBotPose.Location.X & " " & tbpBotPose.Location.Y & " " & tbpBotPose.LocationUncertainty.X & " " &
                                tbpBotPose.LocationUncertainty.Y & " " & tbpBotPose.Orientation & " " & tbpBotPose.OrientationUncertainty & vbCrLf
                    ElseIf strWords(1) = "stop" Or strWords(1) = "halt" Then
                        frmDebug.subWriteLogs("API Command Received: stop")
                        ' The robot is stopped first, then boolStop is set and the mode flags are
                        ' cleared. The get path loop below, for one, ends on boolStop.
                        tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                        boolStop = True
                        boolDockMode = False
                        boolDrivingToDestination = False
                        boolLocalizationInProgress = False
                        strStatusDriving = "STOP mode"
                        subSpeak("play phrase 'By your command.'")
                    ElseIf strWords(1) = "pause" Then
                        ' This toggles, so two "pause" commands cancel out.
                        frmDebug.subWriteLogs("API Command Received: pause")
                        boolPause = Not boolPause
                    ElseIf strWords(1) = "clean" Then
                        ' Only a Vector robot runs cleaning; others reply OK and do nothing.
                        frmDebug.subWriteLogs("API Command Received: clean")
                        If boolVectorSelected Then
                            Dim thVectorClean As New System.Threading.Thread(AddressOf subVectorClean)
                            thVectorClean.Start()
                        Else
                            'NOP
                        End If
                    ElseIf strWords(1) = "photo" Or strWords(3) = "photo" Or strWords(1) = "picture" Or strWords(3) = "picture" Then
                        ' Word 3 is checked too, so "take a photo" matches. Only a flag is set
                        ' here.
                        boolApiTakePhoto = True

                    ElseIf strWords(1) = "follow" And (strWords(2) = "me" Or strWords(2) = "mode") Then
                        ' Follow mode starts on its own thread, and boolStop is not cleared in
                        ' this branch.
                        Dim thFollow As New System.Threading.Thread(AddressOf subFollow)
                        thFollow.Start()
                    ElseIf strWords(1) = "patrol" Then
                        ' "patrol exit" turns patrol off. Otherwise words 2 and 3 are the map X
                        ' and Y and word 4 the interval in minutes. subPatrolTop runs through
                        ' Invoke on the main form; because this method runs on the UI thread, it
                        ' executes synchronously before the reply.
                        boolSettingsChanged = True
                        If strWords(2) = "exit" Then
                            boolPatrolMode = False
                            subSpeak("play phrase 'Patrol Mode disabled.'")
                        Else
                            Dim method As New DelegatePatrolTop(AddressOf subPatrolTop)
                            Dim x As Integer = ftnStringToNumber(strWords(2))
                            Dim y As Integer = ftnStringToNumber(strWords(3))
                            tmcPatrolDestination = ftnConvertToTMC(x, y)
                            intPatrolInterval_min = ftnStringToNumber(strWords(4))
                            frmTorreRioTop.frmMain.Invoke(method, tmcPatrolDestination, intPatrolInterval_min)
                        End If
                    ElseIf strWords(1) = "guard" And strWords(2) = "mode" Then
                        ' "on" first points the sensor up (Vector head angle, arm look-up or a
                        ' 15-degree Kinect tilt), then waits 3 s before enabling, which delays the
                        ' reply. "off" disables, and any other word toggles. The spoken phrase and
                        ' boolDetectObjectMode then follow the final guard state.
                        frmDebug.subWriteLogs("API Command Received: guard mode " & strWords(3))
                        If strWords(3) = "on" Then
                            If boolVectorSelected Then
                                If boolDocked Then
                                    ftnSendCommand("headangle 35")  '---> angle to reasonably detect person head
                                Else
                                    ftnSendCommand("headangle 25")  '---> angle to "get started" on docked view of the floor
                                End If
                            Else
                                If frmArm.boolEnableArm Then
                                    frmArm.boolLookUpAPI = True
                                ElseIf ftnKinectAvailable() AndAlso K_Sensor IsNot Nothing Then            '--->  Because starts in 0 degrees
                                    K_Sensor.ElevationAngle = K_Sensor.ElevationAngle + 15
                                End If
                            End If
                            subWait_ms(3000)   '---> to let subPerimeterSensor send updated measures
                            boolGuardMode = True
                        ElseIf strWords(3) = "off" Then
                            boolGuardMode = False
                        Else
                            boolGuardMode = Not boolGuardMode
                        End If
                        If boolGuardMode Then
                            strStatusDriving = "Guard Mode"
                            subSpeak("play phrase 'Guard Mode active.'")
                        Else
                            strStatusDriving = ""
                            subSpeak("play phrase 'Guard Mode disabled.'")
                        End If
                        boolDetectObjectMode = boolGuardMode
                    ElseIf strWords(1) = "bumper" Then
                        ' A missing or unrecognized side keeps code 7; left, right, front and rear
                        ' map to 5, 6, 4 and 3 for ftnCollisionRecovery.
                        Dim intDirection As Byte = 7
                        Select Case strWords(2)
                            Case "left"
                                intDirection = 5
                            Case "right"
                                intDirection = 6
                            Case "front"
                                intDirection = 4
                            Case "rear"
                                intDirection = 3
                        End Select
                        ftnCollisionRecovery(tbpBotPose, intDirection)
                    ElseIf strWords(1) = "load" And strWords(2) = "settings" And Dir(strWords(3)) <> "" Then
                        ' Dir returns a non-empty name only when a matching file exists. A missing
                        ' file therefore falls through to the unrecognized-command reply instead
                        ' of loading.
                        LoadSettings(strWords(3))
                    ElseIf strWords(1) = "load" And strWords(2) = "map" And Dir(strWords(3)) <> "" Then
                        frmDebug.subWriteLogs("API Command Received: load map")
                        subOpenMap(strWords(3))
                    ElseIf strWords(1) = "save" And strWords(2) = "settings" Then
                        frmDebug.subWriteLogs("API Command Received: save settings")
                        ' The menu handler is called directly, with the landmark array passed as
                        ' its sender argument.
                        frmTorreRioTop.frmMain.mnuSaveSettings_Click(tlmLandMarkArray, Nothing)
                    ElseIf strWords(1) = "get" And strWords(2) = "pose" Then
                        ' The reply starts with "POSE = " here, whereas localize replies with
                        ' "Pose = "; both carry the same six space-separated values.
                        frmDebug.subWriteLogs("API Command Received: get pose")
                        result = "POSE = " & tbpBotPose.Location.X & " " & tbpBotPose.Location.Y & " " &
                                tbpBotPose.LocationUncertainty.X & " " & tbpBotPose.LocationUncertainty.Y & " " & tbpBotPose.Orientation & " " & tbpBotPose.OrientationUncertainty & vbCrLf
                    ElseIf strWords(1) = "get" And strWords(2) = "status" Or strWords(1) = "status" Then
                        ' With And binding tighter, both "get status" and "status" match. "full"
                        ' as word 2 or 3 returns the ftnStatusFull text; otherwise a one-word
                        ' state is returned while the spoken report runs on its own thread. Docked
                        ' is tested first, so a docked robot reports "docked" even while moving.
                        If strWords(2) = "full" Or strWords(3) = "full" Then
                            Dim strMessage As String = ftnStatusFull() & vbCrLf
                            frmDebug.subWriteLogs("API Command Received: status full " & vbCrLf & strMessage)
                            result = strMessage
                        Else
                            frmDebug.subWriteLogs("API Command Received: get status")
                            Dim thStatusVoice As New System.Threading.Thread(AddressOf subStatusVoice)       '<--- To force the use of another thread just for speaking 
                                                                                                             ' and avoid wait for completion of this one for subArmControl
                            thStatusVoice.Start()
                            If boolDocked Then
                                result = "docked" & vbCrLf
                            ElseIf Not tmiMoveInfo.boolBotIsMoving Then
                                result = "stopped" & vbCrLf
                            Else
                                result = "moving" & vbCrLf
                            End If
                        End If
                    ElseIf strWords(1) = "get" And strWords(2) = "path" Then
                        ' After "PATH = ", one " X  Y" line is written per step, and the
                        ' destination is clamped to the map first. Example: a walk through cells
                        ' (10,12) and (11,12) replies with "PATH = " followed by lines " 10  12"
                        ' and " 11  12".
                        frmDebug.subWriteLogs("API Command Received: get path")
                        ' The path is walked with a pose and destination of its own: the robot's are read by running threads
                        Dim tbpPathPose As typeBotPose = tbpBotPose
                        Dim tmcPathDestination As typeMapCoordinate
                        Dim strMessage As String = "PATH = " & vbCrLf
                        tmcPathDestination.X = Int(ftnStringToNumber(strWords(3)))
                        tmcPathDestination.Y = Int(ftnStringToNumber(strWords(4)))
                        tmcPathDestination = ftnCheckMapArrayLimits(tmcPathDestination)
                        ftnGeneratePathToDestination(tmcPathDestination, tbpPathPose.Location)
                        ' The loop ends on reaching the destination, on stop or shutdown, or on a
                        ' step that makes no progress. Stop and shutdown leave a partial path in
                        ' the reply.
                        Do Until ftnCoordinatesEqual(tmcPathDestination, tbpPathPose.Location) Or boolStop Or boolShutDown
                            Dim tmcLast As typeMapCoordinate = tbpPathPose.Location
                            tbpPathPose = ftnFindTargetPose(tbpPathPose, tmcPathDestination)
                            ' The target finder may stop a cell short of the destination: no progress ends the path
                            If ftnCoordinatesEqual(tmcLast, tbpPathPose.Location) Then Exit Do
                            strMessage &= " " & tbpPathPose.Location.X & "  " & tbpPathPose.Location.Y & vbCrLf
                        Loop
                        result = strMessage
                    ElseIf strWords(1) = "transmit" Then
                        ' The text after "transmit" is sent as given. Example: in "pass transmit
                        ' xyz", Len("passtransmit") + 3 = 15, which is the position of "x", so
                        ' "xyz" is sent.
                        frmDebug.subWriteLogs("API Command Received: transmit")
                        ' Only the leading password and command word and their spaces go (strCommand holds the words of either form)
                        strAPIMessage = Mid(strCommand.TrimStart(), Len(strWords(0) & strWords(1)) + 3)
                        ' In the voice form strCommand still holds the "*" padding, which is
                        ' removed here.
                        If InStr(strAPIMessage, "*") <> 0 Then strAPIMessage = strAPIMessage.Replace("*", "")     ' ---> for VOICE
                        ftnSendCommand(strAPIMessage)
                    ElseIf strWords(1) = "Receive" Then
                        ' This branch is logged only, and the reply is just "OK >".
                        frmDebug.subWriteLogs("API Command Received: receive")
                    ElseIf strWords(1) = "look" And strWords(2) = "up" Or strWords(1) = "lookup" Then
                        ' The first available device is used: a Vector's head, then the arm's
                        ' look-up, then a 15-degree Kinect tilt.
                        frmDebug.subWriteLogs("API Command Received: look up")
                        If boolVectorSelected Then
                            ftnSendCommand("headup")
                        ElseIf frmArm.boolEnableArm Then
                            frmArm.boolLookUpAPI = True
                        ElseIf ftnKinectAvailable AndAlso K_Sensor IsNot Nothing Then
                            K_Sensor.ElevationAngle = K_Sensor.ElevationAngle + 15
                        End If

                    ElseIf strWords(1) = "look" And strWords(2) = "down" Then
                        ' Works like look up, tilting down by the same 15 degrees.
                        frmDebug.subWriteLogs("API Command Received: look down")
                        If boolVectorSelected Then
                            ftnSendCommand("headdn")
                        ElseIf frmArm.boolEnableArm Then
                            frmArm.boolLookDownAPI = True
                        ElseIf ftnKinectAvailable AndAlso K_Sensor IsNot Nothing Then
                            K_Sensor.ElevationAngle = K_Sensor.ElevationAngle - 15
                        End If

                    ElseIf strWords(1) = "remember" And strWords(2) = "my" And strWords(3) = "face" Or
                            strWords(1) = "remember" And strWords(2) = "this" And strWords(3) = "face" Or
                            strWords(1) = "remember" And strWords(2) = "me" Then
                        ' A name must be set first with "my name is", and "unidentified" counts as
                        ' no name. Otherwise video and face recognition are turned on, training
                        ' data is loaded if not yet trained, and 10 images are set for recording.
                        frmDebug.subWriteLogs("API Command Received: remember my face")
                        If strPersonName = "" Or strPersonName = "unidentified" Then
                            subSpeak("play phrase tell me your name first")
                        Else
                            boolEnableFaceRecognition = True
                            boolEnableVideo = True
                            frmVideo.timerFrameCapture.Enabled = True
                            frmVideo.Visible = True
                            If Not boolTrained_OCV Then boolTrained_OCV = ftnLoadFaceRecognitionTrainingData_OCV()
                            subSpeak("play phraseA 'OK'")
                            intNumberOfImagesToRecord = 10
                            frmVideo.mnuTrainWebcam.Checked = True
                        End If
                    ElseIf (strWords(1) = "describe" And (strWords(2) = "me" Or strWords(2) = "person")) Then
                        ' The call is awaited, so the reply waits for the description and returns
                        ' its text.
                        result = Await ftnDescribeMe()
                    ElseIf strWords(1) = "describe" And strWords(2) = "scene" Then
                        result = Await frmVideo.ftnDescribeScene()
                    ElseIf strWords(1) = "detect" And strWords(2) = "objects" Then
                        ' detect objects returns its text. identify objects below returns nothing
                        ' beyond "OK >".
                        result = Await frmVideo.ftnDetectObjects()
                    ElseIf strWords(1) = "identify" And strWords(2) = "objects" Then
                        Call frmVideo.subIdentifyObjects()
                    ElseIf strWords(1) = "who" And strWords(2) = "am" And strWords(3) = "i" Or
                            strWords(1) = "who" And strWords(2) = "is" And strWords(3) = "this" Or
                            strWords(1) = "who" And strWords(2) = "is" And strWords(3) = "that" Or
                            strWords(1) = "identify" Then
                        ' With And binding tighter, "who am i", "who is this", "who is that" and a
                        ' bare "identify" all match; "identify objects" is caught by the branch
                        ' above.
                        frmDebug.subWriteLogs("API Command Received: who am i")
                        result = Await ftnWhoAmI()
                    ElseIf strWords(1) = "my" And strWords(2) = "name" And strWords(3) = "is" Then
                        ' Only word 4 is kept, so of a two-word name only the first word is
                        ' stored. In the POST form the name arrives lowercased.
                        frmDebug.subWriteLogs("API Command Received: my name is " & strWords(4))
                        strPersonName = strWords(4)

                    ElseIf strWords(1) = "look" And strWords(2) = "at" And strWords(3) = "me" Then
                        ' This is skipped while driving to a destination, and the reply is OK
                        ' either way.
                        frmDebug.subWriteLogs("API Command Received: look at me")
                        If Not boolDrivingToDestination Then
                            Call subLookAtMe()
                        End If
                    ElseIf strWords(1) = "shutdown" Or strWords(1) = "shut" And strWords(2) = "down" Then
                        ' Shutdown and quit only set flags, and the reply still returns normally.
                        subSpeak("play phrase 'Shutting Down'")
                        boolApiShutDown = True
                    ElseIf strWords(1) = "quit" Then
                        frmDebug.subWriteLogs("API Command Received: quit")
                        boolApiQuit = True
                    ElseIf strWords(1) = "batchfile" Or strWords(1) = "file" Or strWords(1) = "batch" And strWords(2) = "file" Then
                        ' The name is word 2, turned into a checked path by ftnBatchFilePath. Only
                        ' a .bat file inside the current directory is started; otherwise "Batch
                        ' file not found" is spoken.
                        frmDebug.subWriteLogs("API Command Received: batchfile " & strWords(2))
                        Dim strBatchFile As String = ftnBatchFilePath(strWords(2))
                        If strBatchFile <> "" Then
                            subSpeak("play phrase 'starting batch file' ")
                            Process.Start(strBatchFile)
                        Else
                            subSpeak("play phrase 'Batch file not found'")
                        End If
                    ElseIf strWords(1) = "get" And strWords(2) = "snack" Then
                        ' Word 3 is passed as the snack number, words 4 and 5 as map X and Y, and
                        ' word 6 as the target pose's orientation. frmArm.subGetSnack is called
                        ' directly within this request.
                        boolStop = False
                        ftnSendCommand("battery")
                        subSpeak("play phrase 'RodgerRoger' ")
                        Dim tmcDestination As typeMapCoordinate = ftnConvertToTMC(ftnStringToNumber(strWords(4)), ftnStringToNumber(strWords(5)))
                        frmArm.subGetSnack(ftnStringToNumber(strWords(3)), ftnConvertToPose(tmcDestination, ftnStringToNumber(strWords(6))))
                    ElseIf strWords(1) = "get" And strWords(2) = "object" Then
                        ' The five numbers from words 3 to 7 are stored before boolGetAPI is set,
                        ' so they are in place when the flag is seen.
                        boolStop = False
                        frmArm.intXAPI = ftnStringToNumber(strWords(3))
                        frmArm.intXAPI2 = ftnStringToNumber(strWords(4))
                        frmArm.intXAPI3 = ftnStringToNumber(strWords(5))
                        frmArm.intXAPI4 = ftnStringToNumber(strWords(6))
                        frmArm.intXAPI5 = ftnStringToNumber(strWords(7))
                        subSpeak("play phrase 'Right away' ")
                        frmArm.boolGetAPI = True
                    ElseIf strWords(1) = "locate" And strWords(2) = "object" And ftnStringToNumber(strWords(3)) > 0 Then
                        ' A positive object number is required, and it is stored before
                        ' boolPointLocate is raised.
                        boolStop = False
                        frmArm.intXAPI = ftnStringToNumber(strWords(3))
                        subSpeak("play phrase 'Right away' ")
                        frmArm.boolPointLocate = True
                    ElseIf strWords(1) = "find" Then
                        ' ConfigureAwait(False) lets the code after the await continue on a
                        ' thread-pool thread rather than the UI thread. A match needs confidence
                        ' above 0.5 and the same class name as word 2; the reply is then the box
                        ' as X, Y, width and height.
                        boolStop = False
                        Dim tvrObject As typeVisualClassifier = Await frmFind.ftnFindObject(strWords(2), True).ConfigureAwait(False)
                        If tvrObject.dblConfidence > 0.5 And tvrObject.strName = strWords(2) Then
                            result = tvrObject.rect.X & ", " & tvrObject.rect.Y & ", " & tvrObject.rect.Width & ", " & tvrObject.rect.Height
                            subSpeak("play phrase prompt")
                        Else
                            result = strWords(2) & " not found"
                            subSpeak("play phrase alert")
                        End If

                    ElseIf strWords(1) = "help" Or strWords(1) = "?" Then
                        ' The help text lists the command forms; "xx" marks a number and "ssssss"
                        ' marks a word.
                        result = "VALID COMMANDS :" & vbCrLf
                        result &= "   (NOTE : Every command must be preceded by the password)" & vbCrLf
                        result &= "  " & vbCrLf
                        result &= "    turn right xx" & vbCrLf
                        result &= "    turn left xx" & vbCrLf
                        result &= "    forward xx" & vbCrLf
                        result &= "    back xx" & vbCrLf
                        result &= "    open" & vbCrLf
                        result &= "    close" & vbCrLf
                        result &= "    home" & vbCrLf
                        result &= "    up xxx" & vbCrLf
                        result &= "    down xxx" & vbCrLf
                        result &= "    in xxx" & vbCrLf
                        result &= "    out xxx" & vbCrLf
                        result &= "    arm angles xx xx xx xx xx" & vbCrLf
                        result &= "    pick up xx " & vbCrLf
                        result &= "    locate object xx " & vbCrLf
                        result &= "    set orientation xx xx" & vbCrLf
                        result &= "    set destination xxxx xxx" & vbCrLf
                        result &= "    localize" & vbCrLf
                        result &= "    stop" & vbCrLf
                        result &= "    pause" & vbCrLf
                        result &= "    clean" & vbCrLf
                        result &= "    photo" & vbCrLf
                        result &= "    guard mode ssssss" & vbCrLf
                        result &= "    patrol xx xx xx" & vbCrLf
                        result &= "    dock" & vbCrLf
                        result &= "    get pose" & vbCrLf
                        result &= "    get path xxx xxx" & vbCrLf
                        result &= "    get status" & vbCrLf
                        result &= "    get status full" & vbCrLf
                        result &= "    look up" & vbCrLf
                        result &= "    look down" & vbCrLf
                        result &= "    look at me" & vbCrLf
                        result &= "    remember me" & vbCrLf
                        result &= "    my name is ssssss" & vbCrLf
                        result &= "    who am i" & vbCrLf
                        result &= "    follow me" & vbCrLf
                        result &= "    describe me" & vbCrLf
                        result &= "    describe scene" & vbCrLf
                        result &= "    detect objects" & vbCrLf
                        result &= "    batchfile ssssss" & vbCrLf
                        result &= "    speak ssssss" & vbCrLf
                        result &= "    find ssssss" & vbCrLf
                        result &= "    quit" & vbCrLf
                        result &= "    shut down" & vbCrLf
                    Else
                        ' The unrecognized reply is logged with the raw request. The "OK >" suffix
                        ' is added below, as for any other command.
                        result = "ERROR  UNRECOGNIZED COMMAND "
                        subSpeak("play phrase error")
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAPICommands :  ERROR  UNRECOGNIZED COMMAND " & strHTML & vbCrLf & "OK >")
                    End If
                End If
                ' Every reply that passed the password check gets this prompt, including error and
                ' empty replies, unless an exception ended the call.
                result &= vbCrLf & "OK >"
                If boolDebugAPI Then frmDebug.subWriteLogs(" \\\\\  API Response: " & result)
            Else
                ' A wrong password echoes the raw request back in the reply and in the log.
                result = "ERROR  Wrong Password " & strHTML & vbCrLf & "OK >"
                subSpeak("play phrase 'ERROR  Wrong Password'")
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAPICommands :  ERROR Wrong Password " & strHTML)
            End If
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAPICommands :  strAPIMessage =  " & result)
            Return result
        Catch ex As Exception
            ' On an exception the error is only logged. The method then ends without a Return, so
            ' the task's result is Nothing rather than a reply string.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAPICommands :  " & ex.ToString)
        End Try
    End Function

End Module
