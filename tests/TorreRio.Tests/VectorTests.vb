Imports System.Threading
Imports Anki.Vector

''' <summary>
''' Jobs with the Anki Vector (stand-in stubs/Anki.Vector over ./VectorWorld.xml): each test selects and connects
''' the robot as Configure → Bot Select does, and leaves it disconnected and unselected.
''' </summary>
Public Class VectorTests
    Implements IDisposable

    Private Shared boolWorldShortened As Boolean
    Private ReadOnly sngDockTriggerBotBefore As Single = sngDockTriggerBot

    Public Sub New()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         ' Shorter actions, if the robot's world is not read yet in this process.
                         If Not boolWorldShortened Then
                             Dim xdWorld = XDocument.Load("VectorWorld.xml")
                             xdWorld.Root.Element("Timing").SetAttributeValue("MaxActionSeconds", "0.3")
                             xdWorld.Save("VectorWorld.xml")
                             boolWorldShortened = True
                         End If
                         boolSimulatedMovement = False : boolLogFileEnable = True : boolDebugVectorIF = True : frmDebug.strLogFileName = "/tmp/wtE_vec.log" 'DEBUG
                         boolStop = False
                         sngDockTriggerBot = 3.6F         ' the Dock window's bot trigger, for Vector's 4 V battery
                         boolVectorSelected = True
                         ftnVectorConnectTop()
                         subRecalculateVariables()
                     End Sub)
        Assert.True(UiThread.Run(Function() boolBotConnected AndAlso avrVector.IsConnected AndAlso avrVector.Control.HasControl))
        subPoseFromRobot()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UiThread.Run(Sub()
                         avrVector.Motors.StopAllMotors()
                         avrVector.Disconnect().Wait()
                         boolBotConnected = False
                         boolVectorSelected = False
                         boolPauseCommands = False
                         boolStop = False
                         sngDockTriggerBot = sngDockTriggerBotBefore
                     End Sub)
    End Sub

    ''' <summary>The map pose of the robot's own pose (world file: mapX = X/25.4, mapY = (3810 - Y)/25.4).</summary>
    Private Shared Function ftnMapPoseOfRobot() As PointF
        Dim p = avrVector.Pose
        Return New PointF(p.Position.X / 25.4F, (3810 - p.Position.Y) / 25.4F)
    End Function

    Private Shared Function ftnRobotDeg() As Single
        Return ftnConvertTo360(avrVector.Pose.Rotation.AngleZ * 57.29578F)
    End Function

    ''' <summary>Sets the map pose to where the robot is, as a user places the bot on the map.</summary>
    Private Shared Sub subPoseFromRobot()
        UiThread.Run(Sub()
                         Dim pt = ftnMapPoseOfRobot()
                         tbpBotPose = ftnConvertToPose(ftnConvertToTMC(CInt(pt.X), CInt(pt.Y)), CInt(ftnRobotDeg()))
                         ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
                     End Sub)
    End Sub

    Private Shared Sub subAssertMapFollowsRobot(Optional sngTolerance_i As Single = 3)
        UiThread.Run(Sub()
                         Dim pt = ftnMapPoseOfRobot()
                         Assert.InRange(tbpBotPose.Location.X, pt.X - sngTolerance_i, pt.X + sngTolerance_i)
                         Assert.InRange(tbpBotPose.Location.Y, pt.Y - sngTolerance_i, pt.Y + sngTolerance_i)
                         Assert.InRange(Math.Abs(ftnConvertTo180(tbpBotPose.Orientation - ftnRobotDeg())), 0, 4)
                     End Sub)
    End Sub

    Private Shared Function ftnApi(strCommand As String) As String
        Return UiThread.Run(Function() ftnAPICommands(UiThread.strTestPassword & " " & strCommand)).Result
    End Function

    <Fact>
    Public Sub ApiForwardAndTurn_MoveTheRobotAndTheMapPoseFollows()
        Dim ptStart = UiThread.Run(Function() ftnMapPoseOfRobot())
        Dim sngDeg = UiThread.Run(Function() ftnRobotDeg())
        ftnApi("turn left 30")
        Assert.InRange(Math.Abs(ftnConvertTo180(UiThread.Run(Function() ftnRobotDeg()) - sngDeg - 30)), 0, 3)
        subAssertMapFollowsRobot()
        ftnApi("forward 10")
        Dim ptEnd = UiThread.Run(Function() ftnMapPoseOfRobot())
        Assert.InRange(Math.Sqrt((ptEnd.X - ptStart.X) ^ 2 + (ptEnd.Y - ptStart.Y) ^ 2), 9, 11)
        subAssertMapFollowsRobot()
    End Sub

End Class
