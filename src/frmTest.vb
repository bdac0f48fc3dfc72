''' <summary>
''' Keeps shoulder and elbow angles from two up-down controls and, when the set button is clicked,
''' homes the arm on frmArm, reads its angles, swaps in the stored shoulder and elbow values and
''' moves the arm there.
''' </summary>
Public Class frmTest
    Private sngShoulderAngle As Single
    Private sngElbowAngle As Single

    Private Sub UpdnShoulder_ValueChanged(sender As Object, e As EventArgs) Handles updnShoulder.ValueChanged
        ' The arm does not move here; the value waits until the set button is clicked.
        sngShoulderAngle = CSng(updnShoulder.Value)
    End Sub

    Private Sub UpdnElbow_ValueChanged(sender As Object, e As EventArgs) Handles updnElbow.ValueChanged
        sngElbowAngle = CSng(updnElbow.Value)
    End Sub

    Private Sub ButSet_Click(sender As Object, e As EventArgs) Handles butSet.Click
        Dim typTestAngles As frmArm.typeArmAngles
        With typTestAngles
            .sngGripperOpening = frmArm.sngGripperOpenAngle + 88.0!
        End With

        frmArm.subHome(False)
        typTestAngles = frmArm.ftnGetArmAngles(True)
        ' Only the shoulder and elbow differ from the angles just read.
        typTestAngles.sngShoulder = sngShoulderAngle
        typTestAngles.sngElbow = sngElbowAngle
        frmArm.subMoveArmToNewAngles(typTestAngles, False)
    End Sub

End Class
