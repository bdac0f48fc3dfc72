''' <summary>
''' Plays Pong on the form and shows it on the robot's face. Load measures the court and paddles
''' from the form, zeroes the scores and serves, and then three timers drive play. tmrBall moves the
''' ball and handles walls, paddle hits and misses. tmrPaddle steers the left paddle automatically
''' and places the right one from the robot's proximity reading, while tmrBreak runs the two-tick
''' pause and re-serve after each point. pointScored either starts that pause or ends the game at
''' intWinningScore, and tmrUpdateScreen separately captures the form and sends a crop of it to the
''' robot's screen.
''' </summary>
Public Class frmPong
    ' --------------------------------------------------------------------------------------------------------------------------------
    '   ROUTINE:    frmPong / .vb
    '
    '   NOTES:      Pong game. Game set to play until one or other reaches a winning score set by intWinningScore
    '
    '   STARTED:    ~August 2019
    '
    '   UPDATES:    
    '
    ' --------------------------------------------------------------------------------------------------------------------------------
    ' --------------------------------------- Declarations ---------------------------------------
    Private vx As Single
    ''' <summary>
    ''' vx and vy are the ball velocity; tmrBall divides vy by 5 and vx by 3.5 before moving, and
    ''' the sign of vx decides which paddle is tested for contact.
    ''' </summary>
    Private vy As Single
    Private paddleZone As Integer
    Private intWinningScore As Integer = 11
    Private intScoreLeft As Integer
    Private intScoreRight As Integer
    ''' <summary>
    ''' Set to 1 after a left point and 2 after a right point; tmrBreak serves from that side's
    ''' paddle.
    ''' </summary>
    Private lastPoint As Integer
    ''' <summary>
    ''' Counts tmrBreak ticks within one pause and goes back to 0 on the second tick.
    ''' </summary>
    Private breakCount As Integer = 0
    ''' <summary>
    ''' Court edges are set in load, each one pixel inside DisplayRectangle; intCCourt is the
    ''' horizontal centre used by the left paddle's tracking.
    ''' </summary>
    Private intLCourt As Integer
    Private intRcourt As Integer
    Private intTCourt As Integer
    Private intBCourt As Integer
    Private intCCourt As Integer
    Private intBallW As Integer
    Private intBallH As Integer
    Private intPadLH As Integer
    Private intPadRH As Integer
    Private intPadLTop As Integer
    Private intPadRTop As Integer
    ''' <summary>
    ''' Paddle faces: the x of the left paddle's right edge and of the right paddle's left edge,
    ''' used for serving and for deciding who scored.
    ''' </summary>
    Private intPadFaceL
    Private intPadFaceR
    ''' <summary>
    ''' Keeps frmPong_Load from starting again while a load is still in progress, for example when a
    ''' touch is reported during it.
    ''' </summary>
    Private boolPongLoadBusy As Boolean = False
    ''' <summary>
    ''' Single copy of the left paddle top, so the 0.7 and 0.2 per-tick steps accumulate; the
    ''' Integer Top alone would round a 0.2 step away and never move.
    ''' </summary>
    Private sngPaddleHeightLeft As Single = 0

    ' -------------------------------------------------------------------------------------------------------------------------
    '   ROUTINE:    frmPong_Load / .vb
    '
    '   NOTES:      Called when the form loads.
    '
    '   STARTED:    February 2017
    '
    '   UPDATES:
    ' -------------------------------------------------------------------------------------------------------------------------
    Sub frmPong_Load() Handles Me.Load
        ' Load does nothing unless the robot is connected and movement is not simulated.
        If boolPongLoadBusy = False And boolBotConnected = True And boolSimulatedMovement = False Then
            boolPongLoadBusy = True
            tmrBreak.Stop()
            breakCount = 0
            Me.Visible = True
            strStatusDriving = "Let's play Pong!"

            tmrUpdateScreen.Start()

            ' Raises the head to 40 degrees and waits 2 s before measuring and serving.
            avrVector.Behavior.SetHeadAngle(Anki.Vector.Types.Angle.Degrees(40), 10, 10, 0, 0).ConfigureAwait(False)
            Call subWait_ms(2000)
            intLCourt = Me.DisplayRectangle.Left + 1
            intRcourt = Me.DisplayRectangle.Left + Me.DisplayRectangle.Width - 1
            intTCourt = Me.DisplayRectangle.Top + 1
            intBCourt = Me.DisplayRectangle.Top + Me.DisplayRectangle.Height - 1
            intCCourt = Me.DisplayRectangle.Left + (Me.DisplayRectangle.Width / 2)
            intBallW = lblBall.Width
            intBallH = lblBall.Height
            intPadLH = lblPaddleLeft.Height
            intPadRH = lblPaddleRight.Height
            ' Centres the paddles vertically, e.g. display top 0, height 100 and paddle height 20
            ' give a top of 40.
            intPadLTop = Me.DisplayRectangle.Top + (Me.DisplayRectangle.Height / 2 - lblPaddleLeft.Height / 2)
            sngPaddleHeightLeft = intPadLTop
            intPadRTop = Me.DisplayRectangle.Top + (Me.DisplayRectangle.Height / 2 - lblPaddleRight.Height / 2)
            lblPaddleRight.Top = intPadRTop
            intPadFaceL = lblPaddleLeft.Left + lblPaddleLeft.Width
            intPadFaceR = lblPaddleRight.Left
            ' Scores are zeroed before the serve, so a touch restart always begins a fresh game.
            resetScores()
            subStartGame()
            boolPongLoadBusy = False
        End If
    End Sub
    ''' <summary>
    ''' Handles both FormClosing and FormClosed, so it runs twice on one close; all four timers stop
    ''' before the screen and animation commands go out.
    ''' </summary>
    Sub subPongExit() Handles MyBase.FormClosing, MyBase.FormClosed
        Try
            tmrBall.Stop()
            tmrBreak.Stop()
            tmrPaddle.Stop()
            tmrUpdateScreen.Stop()
            Call subWait_ms(200)

            If (boolSimulatedMovement = False And boolBotConnected = True) Then
                avrVector.Screen.DisplaySolidColor(Anki.Vector.Types.Color.Red, 200, True)
            End If
            Call subWait_ms(200)
            avrVector.Animation.PlayAnimation("anim_eyepose_default", 1, False, False, False).ConfigureAwait(False)

            Me.Visible = False
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subPongExit : " & " " & exError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Freezes play and shows fixed score text; the score fields are untouched, so the next point
    ''' overwrites these labels.
    ''' </summary>
    Sub subPongPhoto()
        tmrBall.Stop()
        tmrBreak.Stop()
        tmrPaddle.Stop()
        lblLeftScore.Text = "8"
        lblRightScore.Text = "7"
    End Sub

    ''' <summary>
    ''' Touching the robot at any time, even mid-game, reruns the whole load and restarts the game.
    ''' </summary>
    Private Sub tmrPaddle_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPaddle.Tick
        If (avrVector.Touch.IsBeingTouched) Then
            frmPong_Load()
        End If

        'stick to ball
        If lblBall.Left < intCCourt - intBallW / 2 And vx < 0 Then
            If lblBall.Top + intBallH / 2 > sngPaddleHeightLeft + intPadLH / 2 Then
                If sngPaddleHeightLeft + intPadLH < intBCourt Then
                    sngPaddleHeightLeft += 0.7
                End If
            ElseIf lblBall.Top + intBallH / 2 < sngPaddleHeightLeft + intPadLH / 2 Then
                If sngPaddleHeightLeft > intTCourt Then
                    sngPaddleHeightLeft -= 0.7
                End If
            End If
        Else
            ' Otherwise it drifts back toward its starting top at 0.2 per tick.
            If sngPaddleHeightLeft < intPadLTop Then
                sngPaddleHeightLeft += 0.2
            ElseIf sngPaddleHeightLeft > intPadLTop Then
                sngPaddleHeightLeft -= 0.2
            End If
        End If
        ' Clamp keeps the paddle within the court whatever the steps did.
        If sngPaddleHeightLeft < intTCourt Then
            sngPaddleHeightLeft = intTCourt
        ElseIf sngPaddleHeightLeft > intBCourt - intPadLH Then
            sngPaddleHeightLeft = intBCourt - intPadLH
        End If

        lblPaddleLeft.Top = sngPaddleHeightLeft
        ' The right paddle is the player's, positioned from distance.
        lblPaddleRight.Top = ftnPlayerPaddlePosition()
    End Sub

    Private Sub tmrBall_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrBall.Tick
        ' Top and Left are Integer, so each move is rounded: vx of -5 moves -1.43, i.e. 1 pixel,
        ' and vy of 1 gives 0.2, so the ball moves only horizontally until a paddle changes vy.
        lblBall.Top = lblBall.Top + vy / 5
        lblBall.Left = lblBall.Left + vx / 3.5
        If lblBall.Top < intTCourt Then
            lblBall.Top = intTCourt
        End If
        If lblBall.Top > intBCourt - intBallH Then
            lblBall.Top = intBCourt - intBallH
        End If
        ' Because the ball is clamped first, any contact with top or bottom reverses vy and plays
        ' the bounce sound.
        If lblBall.Top <= intTCourt Or lblBall.Top >= intBCourt - intBallH Then
            vy = -vy
            Call subSpeak("play phrase bar")
        End If
        If vx < 0 Then
            ' Tests whether the ball's vertical span overlaps the paddle; a miss falls through to
            ' the edge check below.
            If lblBall.Top > lblPaddleLeft.Top - intBallH And lblBall.Top < lblPaddleLeft.Top + intPadLH Then
                If lblBall.Left <= intPadFaceL Then
                    Randomize()
                    ' Rnd is in [0,1), so Rnd*6-3 lies in [-3,3) and rounds on conversion to
                    ' -3..3; the left return angle is random, e.g. Rnd 0.6 gives 0.6, zone 1, vy
                    ' -3 and vx 4.
                    paddleZone = (Rnd() * 6) - 3
                    Select Case paddleZone
                        Case 3
                            vy = -5
                            vx = 2
                        Case 2
                            vy = -4
                            vx = 3
                        Case 1
                            vy = -3
                            vx = 4
                        Case 0
                            vy = 0
                            vx = 5
                        Case -1
                            vy = 3
                            vx = 4
                        Case -2
                            vy = 4
                            vx = 3
                        Case -3
                            vy = 5
                            vx = 2
                    End Select
                    Call subSpeak("play phrase pop")
                End If
            ElseIf lblBall.Left <= intLCourt Then
                pointScored()
            End If
        ElseIf vx > 0 Then
            If lblBall.Top > lblPaddleRight.Top - intBallH And lblBall.Top < lblPaddleRight.Top + intPadRH Then
                If lblBall.Left + intBallW > lblPaddleRight.Left Then
                    ' The right paddle's return angle comes from where the ball struck it, via
                    ' getZoneR.
                    getZoneR()
                    Select Case paddleZone
                        Case 3
                            vy = -5
                            vx = -2
                        Case 2
                            vy = -4
                            vx = -3
                        Case 1
                            vy = -3
                            vx = -4
                        Case 0
                            vy = 0
                            vx = -5
                        Case -1
                            vy = 3
                            vx = -4
                        Case -2
                            vy = 4
                            vx = -3
                        Case -3
                            vy = 5
                            vx = -2
                    End Select
                    Call subSpeak("play phrase pop")
                End If
            ElseIf lblBall.Left > intRcourt - intBallW Then
                pointScored()
            End If
        End If
    End Sub


    ''' <summary>
    ''' First tick recentres the paddles and places the ball at the scorer's paddle face; the second
    ''' tick raises the head again, shows the ball and relaunches it.
    ''' </summary>
    Private Sub tmrBreak_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrBreak.Tick
        breakCount += 1
        If breakCount = 1 Then
            lblPaddleLeft.Top = intPadLTop
            lblPaddleRight.Top = intPadRTop
            If lastPoint = 1 Then
                lblBall.Top = lblPaddleLeft.Top + intPadLH / 2 - intBallH / 2
                lblBall.Left = intPadFaceL
                vx = 5
            ElseIf lastPoint = 2 Then
                lblBall.Top = lblPaddleRight.Top + intPadRH / 2 - intBallH / 2
                lblBall.Left = intPadFaceR - lblBall.Width
                vx = -5
            End If
            Randomize()
            ' Serve slope vy is random in [-5,5).
            vy = Rnd() * 10 - 5
        ElseIf breakCount = 2 Then
            avrVector.Behavior.SetHeadAngle(Anki.Vector.Types.Angle.Degrees(40), 10, 10, 0, 0).ConfigureAwait(False)
            breakCount = 0
            lblBall.Visible = True
            tmrBall.Start()
            tmrBreak.Stop()
            Call subSpeak("play phrase default")
        End If
    End Sub

    ''' <summary>
    ''' A new game always serves from the right paddle toward the left.
    ''' </summary>
    Public Sub subStartGame()
        lblBall.Top = lblPaddleRight.Top + intPadRH / 2 - intBallH / 2
        lblBall.Left = intPadFaceR - lblBall.Width
        lblBall.Visible = True
        vx = -5
        Randomize()
        vy = Rnd() * 10 - 5
        tmrPaddle.Start()
        tmrBall.Start()
        Call subSpeak("play phrase default")
    End Sub

    ''' <summary>
    ''' Zone comes from the ball centre's offset below the paddle top; e.g. paddle top 40, ball top
    ''' 45 and height 4 give centre 47, offset 7, zone 0, so the ball returns flat.
    ''' </summary>
    Public Sub getZoneR()
        If lblBall.Top + intBallH / 2 < lblPaddleRight.Top + 2 Then
            paddleZone = 3
        ElseIf lblBall.Top + intBallH / 2 < lblPaddleRight.Top + 4 Then
            paddleZone = 2
        ElseIf lblBall.Top + intBallH / 2 < lblPaddleRight.Top + 6 Then
            paddleZone = 1
        ElseIf lblBall.Top + intBallH / 2 < lblPaddleRight.Top + 10 Then
            paddleZone = 0
        ElseIf lblBall.Top + intBallH / 2 < lblPaddleRight.Top + 12 Then
            paddleZone = -1
        ElseIf lblBall.Top + intBallH / 2 < lblPaddleRight.Top + 14 Then
            paddleZone = -2
        Else
            paddleZone = -3
        End If
    End Sub

    ''' <summary>
    ''' The scorer is decided by which paddle face the ball has passed.
    ''' </summary>
    Public Sub pointScored()

        tmrBall.Stop()
        If lblBall.Left < intPadFaceL Then
            intScoreRight += 1
            lastPoint = 2
            lblRightScore.Text = CStr(intScoreRight)
        ElseIf lblBall.Left + intBallW > intPadFaceR Then
            intScoreLeft += 1
            lastPoint = 1
            lblLeftScore.Text = CStr(intScoreLeft)
        End If
        lblBall.Visible = False
        ' Scores rise by one each point, so equality with intWinningScore is reached exactly.
        ' reset stops the paddle timer too; it is started again so the next touch can begin a new game.
        If intScoreLeft = intWinningScore Then
            Call subSpeak("play phrase tada")
            reset()
            tmrPaddle.Start()
            strStatusDriving = "Sorry, better luck next time!"

            resetScores()
        ElseIf intScoreRight = intWinningScore Then
            Call subSpeak("play phrase tada")
            reset()
            tmrPaddle.Start()
            strStatusDriving = "Congratulations!"
            resetScores()
        Else
            ' Otherwise the break timer pauses and then re-serves.
            tmrBreak.Start()
        End If
        ' Plays after every point, including the game-ending one.
        Call subSpeak("play phrase prompt")
    End Sub
    ''' <summary>
    ''' Leaves scores and the screen timer alone; callers restart timers as needed.
    ''' </summary>
    Public Sub reset()

        tmrBall.Stop()
        tmrBreak.Stop()
        tmrPaddle.Stop()
        lblBall.Visible = False
        lblPaddleLeft.Top = intPadLTop
        lblPaddleRight.Top = intPadRTop

    End Sub
    Public Sub resetScores()

        intScoreLeft = 0
        intScoreRight = 0
        lblLeftScore.Text = "0"
        lblRightScore.Text = "0"


    End Sub
    Public Function ftnPlayerPaddlePosition() As Integer
        Dim intX As Integer
        Try
            ' Subtracts 50 mm and floors at 0; e.g. 110 mm gives 60, clamped into the court, while
            ' 175 mm or more gives at least 125 and the paddle stays put. If the range read
            ' throws, 0 is returned.
            intX = Math.Max(ftnGetVectorRange_mm() - 50, 0)
            If intX < 125 And avrVector.Proximity.SignalQuality > 0.02 Then
                intX = Math.Min(Math.Max(intX, intTCourt), intBCourt - intPadRH)
                strStatusDriving = "Paddle = " & intX
            Else
                intX = lblPaddleRight.Top
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPlayerPaddlePosition : " & " " & ex.ToString)
        End Try
        Return intX
    End Function
    Private boolUpdateVectorScreenBusy As Boolean = False
    ''' <summary>
    ''' Await hands control back to the message loop, so the busy flag stops another tick from
    ''' starting a second capture.
    ''' </summary>
    Public Async Sub subUpdateVectorScreen() Handles tmrUpdateScreen.Tick
        Try
            If boolUpdateVectorScreenBusy = False Then
                boolUpdateVectorScreenBusy = True
                Dim bmp As New System.Drawing.Bitmap(Me.Width, Me.Height)
                Me.DrawToBitmap(bmp, New Rectangle(0, 0, Me.Width, Me.Height))

                ' Crops a 184 by 96 region at (8,31) from the full form capture.
                Dim cloneRect As New Rectangle(8, 31, 184, 96)

                Dim bmCrop As Bitmap = bmp.Clone(cloneRect, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                bmp.Dispose()
                If boolSimulatedMovement = False And boolBotConnected = True Then

                    Await avrVector.Screen.DisplayImageRgb24(ftnConvertBitMapToRGB(bmCrop), 0, False)
                End If
                bmCrop.Dispose()

                boolUpdateVectorScreenBusy = False
            End If
        Catch ex As Exception
            ' Cleared here too so one failure does not block every later update.
            boolUpdateVectorScreenBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subUpdateVectorScreen : " & " " & ex.ToString)
        End Try
    End Sub


End Class
