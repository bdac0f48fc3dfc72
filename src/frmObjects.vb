''' <summary>
''' Object editor (Configure, Objects): objects are items which may be picked up by an arm equipped
''' robot. UpDnObject chooses the object of frmArm.taoObjectArray being edited; frmArm sets it to
''' the object it fetches. Edits go straight into the table, which File, Save Settings saves.
''' </summary>
Public Class frmObjects

    Private boolLoading As Boolean = False

    ' The window the user opened. frmArm may set UpDnObject from a worker thread, whose default
    ' instance is a hidden copy of its own; the window shown follows that copy.
    Private Shared m_frmShown As frmObjects

    Private Sub frmObjects_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        m_frmShown = Me
        subObjectLoad()
    End Sub

    ''' <summary>
    ''' Fills the boxes from the object chosen. The boxes' own handler is held off meanwhile, or it
    ''' would write the half-filled boxes into the new object.
    ''' </summary>
    Private Sub subObjectLoad() Handles UpDnObject.ValueChanged
        Try
            If m_frmShown IsNot Nothing AndAlso m_frmShown IsNot Me AndAlso m_frmShown.IsHandleCreated Then
                Dim intObject As Integer = UpDnObject.Value
                m_frmShown.BeginInvoke(Sub() m_frmShown.UpDnObject.Value = intObject)
            End If
            boolLoading = True
            With frmArm.taoObjectArray(CInt(UpDnObject.Value))
                txtObjectName.Text = .strName
                UpDnLocX.Value = .tmcLocation.X
                UpDnLocY.Value = .tmcLocation.Y
                UpDnHeight.Value = .intObjectHeight
                UpDnOrientation.Value = .intOrientation
                UpDnRotation.Value = .intRotation
                UpDnGripOffsetX.Value = .intGripOffsetX_mm
                UpDnGripOffsetY.Value = .intGripOffsetY_mm
                UpDnGripOffsetZ.Value = .intGripOffsetZ_mm
            End With
            boolLoading = False
        Catch ex As Exception
            boolLoading = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subObjectLoad :  " & ex.ToString)
        End Try
    End Sub

    Private Sub subObjectChanged() Handles txtObjectName.TextChanged, UpDnLocX.ValueChanged, UpDnLocY.ValueChanged, UpDnHeight.ValueChanged,
            UpDnOrientation.ValueChanged, UpDnRotation.ValueChanged, UpDnGripOffsetX.ValueChanged, UpDnGripOffsetY.ValueChanged, UpDnGripOffsetZ.ValueChanged
        Try
            If Not boolLoading Then
                With frmArm.taoObjectArray(CInt(UpDnObject.Value))
                    .strName = txtObjectName.Text
                    .tmcLocation.X = UpDnLocX.Value
                    .tmcLocation.Y = UpDnLocY.Value
                    .intObjectHeight = UpDnHeight.Value
                    .intOrientation = UpDnOrientation.Value
                    .intRotation = UpDnRotation.Value
                    .intGripOffsetX_mm = UpDnGripOffsetX.Value
                    .intGripOffsetY_mm = UpDnGripOffsetY.Value
                    .intGripOffsetZ_mm = UpDnGripOffsetZ.Value
                End With
                boolSettingsChanged = True
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subObjectChanged :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Edits are already in the table, so OK only hides and closes the form.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Me.Visible = False
        Close()
    End Sub

End Class
