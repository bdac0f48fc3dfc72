Imports System.Net
Imports System.Net.Http

''' <summary>
''' The API servers of the running program: plain lines over TCP (API #1) and HTTP POST (API #2) on
''' 127.0.0.1, at the ports of the settings; and the background monitor.
''' </summary>
Public Class ApiServerTests

    Private Shared ReadOnly strPw As String = UiThread.strTestPassword

    Private Shared Function ftnSend(ParamArray strLines() As String) As String
        UiThread.EnsureStarted()
        Return ftnSendLines(UiThread.Run(Function() intAPI1Port), strLines)
    End Function

    Private Shared Function ftnPost(strPathAndQuery As String) As String
        UiThread.EnsureStarted()
        Using htcClient As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
            Dim hrmReply = htcClient.PostAsync("http://127.0.0.1:" & UiThread.Run(Function() intAPI2Port) & strPathAndQuery, New StringContent("")).Result
            Assert.Equal(HttpStatusCode.OK, hrmReply.StatusCode)
            Return hrmReply.Content.ReadAsStringAsync().Result
        End Using
    End Function

    ''' <summary>Runs the body with the bot at a known pose and simulated movement, then restores both.</summary>
    Private Shared Sub subWithPose(intX As Integer, intY As Integer, sngO As Single, actBody As Action)
        UiThread.EnsureStarted()
        Dim tbpSaved As typeBotPose = UiThread.Run(Function() tbpBotPose)
        Dim boolSimulatedSaved As Boolean = UiThread.Run(Function() boolSimulatedMovement)
        Try
            UiThread.Run(Sub()
                             boolSimulatedMovement = True
                             boolStop = False
                             tbpBotPose = ftnConvertToPose(ftnConvertToTMC(intX, intY), sngO)
                             tbpBotPose.LocationUncertainty.X = 2
                             tbpBotPose.LocationUncertainty.Y = 2
                             tbpBotPose.OrientationUncertainty = 3
                         End Sub)
            actBody()
        Finally
            UiThread.Run(Sub()
                             tbpBotPose = tbpSaved
                             boolSimulatedMovement = boolSimulatedSaved
                             boolStop = False
                         End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub PlainLines_SetPoseThenGetPose_OneConnection()
        subWithPose(50, 60, 0, Sub()
                                   Dim strReply = ftnSend(strPw & " set pose 100 90 2 2 45 3", strPw & " get pose")
                                   Assert.Equal(vbCrLf & "OK >" & vbCrLf & "POSE = 100 90 2 2 45 3" & vbCrLf & vbCrLf & "OK >" & vbCrLf, strReply)
                                   Assert.Equal(100, UiThread.Run(Function() tbpBotPose.Location.X))
                               End Sub)
    End Sub

    ''' <summary>The full status holds the laptop's charge: full where the platform reports no battery.</summary>
    <Fact>
    Public Sub StatusFull_HoldsTheLaptopsCharge()
        Dim strReply As String = ftnSend(strPw & " get status full")
        Assert.StartsWith("Pose = ", strReply)
        Assert.Contains("Battery Percentage = 100" & vbCrLf, strReply)
    End Sub

    <Fact>
    Public Sub HttpPost_GetPose()
        subWithPose(120, 70, 90, Sub()
                                     Dim strReply = ftnPost("/?p=" & strPw & "&c=get&d=pose&")
                                     Assert.Equal("POSE = 120 70 2 2 90 3" & vbCrLf & vbCrLf & "OK >" & vbCrLf, strReply)
                                 End Sub)
    End Sub

    <Fact>
    Public Sub Forward10_SimulatedMovement_MovesTheBot()
        subWithPose(100, 90, 0, Sub()
                                    Assert.EndsWith("OK >" & vbCrLf, ftnSend(strPw & " forward 10"))
                                    Assert.Equal("POSE = 110 90", ftnSend(strPw & " get pose").Substring(0, 13))
                                End Sub)
    End Sub

    <Fact>
    Public Sub Localize_RepliesThePose()
        subWithPose(100, 90, 0, Sub()
                                    Assert.StartsWith("Pose = 100 90 ", ftnPost("/?cmd=" & strPw & "%20localize%20"))
                                End Sub)
    End Sub

    <Fact>
    Public Sub GetPath_ListsStepsToTheDestination_PoseKept()
        subWithPose(100, 90, 0, Sub()
                                    Dim strReply = ftnSend(strPw & " get path 130 90")
                                    Assert.Matches("^PATH = \r\n( \d+  \d+\r\n)+\r\nOK >", strReply)
                                    Assert.Contains(" 130  90" & vbCrLf, strReply)
                                    Assert.Equal(100, UiThread.Run(Function() tbpBotPose.Location.X))
                                    ' A destination within the close-enough distance is reached at once.
                                    Assert.True(UiThread.Run(Function() ftnDriveToDestination(tbpBotPose, ftnConvertToPose(ftnConvertToTMC(102, 90), 0), False, 4, False)))
                                End Sub)
    End Sub

    ''' <summary>Follow me with no one in sight turns to search; a session started again searches again.</summary>
    <Fact>
    Public Sub FollowMe_NoOneInSight_EachSessionTurnsToSearch()
        subWithPose(100, 90, 0, Sub()
                                    For intSession As Integer = 1 To 2
                                        Dim sngStart As Single = UiThread.Run(Function() tbpBotPose.Orientation)
                                        ftnSend(strPw & " follow me")
                                        Assert.True(UiThread.WaitFor(Function() Math.Abs(ftnConvertTo180(tbpBotPose.Orientation - sngStart)) > 45, 10000), "session " & intSession)
                                        Threading.Thread.Sleep(8000)        ' the session's other search turns
                                        ftnSend(strPw & " stop")
                                        Assert.True(UiThread.WaitFor(Function() Not boolFollowMode, 10000))
                                        Threading.Thread.Sleep(3000)        ' its exit announcements
                                    Next
                                End Sub)
    End Sub

    <Fact>
    Public Sub Stop_SetsStopMode()
        subWithPose(100, 90, 0, Sub()
                                    Assert.Equal(vbCrLf & "OK >" & vbCrLf, ftnSend(strPw & " stop"))
                                    Assert.True(UiThread.Run(Function() boolStop))
                                    Assert.Equal("STOP mode", UiThread.Run(Function() strStatusDriving))
                                    ' In stop mode a curve leaves the pose where it is.
                                    Assert.Equal(100, UiThread.Run(Function() ftnBotCurve(tbpBotPose, ftnConvertToPose(ftnConvertToTMC(120, 100), 0)).Location.X))
                                End Sub)
    End Sub

    <Fact>
    Public Sub Help_ListsTheCommands()
        Dim strReply = ftnPost("/?p=" & strPw & "&c=help&")
        Assert.StartsWith("VALID COMMANDS :", strReply)
        Assert.Contains("    get path xxx xxx" & vbCrLf, strReply)
        Assert.EndsWith("OK >" & vbCrLf, strReply)
    End Sub

    <Fact>
    Public Sub WrongPassword_RefusedAndNotRun()
        subWithPose(100, 90, 0, Sub()
                                    Dim strReply = ftnSend("wrong set pose 10 10 1 1 0 1")
                                    Assert.StartsWith("ERROR  Wrong Password wrong set pose", strReply)
                                    Assert.Equal(100, UiThread.Run(Function() tbpBotPose.Location.X))
                                    Assert.StartsWith("ERROR  Wrong Password", ftnPost("/?p=wrong&c=stop&"))
                                    Assert.False(UiThread.Run(Function() boolStop))
                                End Sub)
    End Sub

    ''' <summary>
    ''' An ER1 move waits until it is no longer "moving": the monitor asks the bot and ends the move
    ''' (no ER1 is connected here, so the bot reports it is not moving).
    ''' </summary>
    <Fact>
    Public Sub Monitor_EndsER1MoveWhenBotReportsStopped()
        subWithPose(100, 90, 0, Sub()
                                    Try
                                        UiThread.Run(Sub()
                                                         boolSimulatedMovement = False
                                                         boolER1Selected = True
                                                         Dim tbpTarget = ftnConvertToPose(ftnConvertToTMC(150, 90), 0)
                                                         ftnSetMoveInfo(TypeOfMove.FWD, tbpBotPose, tbpTarget, True)
                                                         tmiMoveInfo.boolMoveCommandInProgress = False
                                                     End Sub)
                                        Assert.True(UiThread.WaitFor(Function() Not tmiMoveInfo.boolBotIsMoving, 5000))
                                    Finally
                                        UiThread.Run(Sub()
                                                         boolER1Selected = False
                                                         ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
                                                     End Sub)
                                    End Try
                                End Sub)
    End Sub

    ''' <summary>
    ''' "shutdown" closes the program: run in a process of its own, started as a user would, with the
    ''' settings changed (a patrol ended) and a drive under way (the bot, not placed, is lost and its
    ''' recovery waits), so the close runs inside the drive's wait and asks nothing.
    ''' </summary>
    <Fact>
    Public Sub Shutdown_ClosesTheProgram()
        Dim intPort As Integer
        Dim strWork As String = ftnMakeFolder("Shutdown", Sub(x) x.Element("xml_boolSimulatedMovement").Value = "true", intPort)
        Using prcProgram As Process = ftnStart(strWork, Nothing)
            Try
                ftnSendLines(intPort, strPw & " patrol exit", strPw & " set destination 60 150")
                Threading.Thread.Sleep(3000)
                Assert.EndsWith("OK >" & vbCrLf, ftnSendLines(intPort, strPw & " shutdown"))
                Assert.True(prcProgram.WaitForExit(20000))
            Finally
                If Not prcProgram.HasExited Then prcProgram.Kill()
            End Try
        End Using
    End Sub

End Class
