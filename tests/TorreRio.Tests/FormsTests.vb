Imports System.Threading

''' <summary>
''' The editors of Configure (Landmarks, Objects) opened as their menus open them.
''' </summary>
Public Class FormsTests

    <Fact>
    Public Sub Landmarks_AddedDrawnSavedAndLoadedBack()
        UiThread.EnsureStarted()
        ' The settings file and the landmark array are copied first and put back in the Finally,
        ' because the test saves settings over the default file.
        Dim strSettings As String = File.ReadAllText(frmTorreRioTop.strDefaultSettingsFile)
        Dim tlmSaved() As typeLandMark = CType(tlmLandMarkArray.Clone(), typeLandMark())
        Try
            UiThread.Run(Sub()
                             Dim frm = My.MyProject.Forms.frmLandMarkEdit
                             frm.Show()
                             ' Moved to the right of the main window, so the editor does not cover
                             ' the map pixel being sampled.
                             frm.Location = New Point(frmTorreRioTop.frmMain.Right + 10, 0)
                             frm.UpDnLandMark.Value = 120
                             ' Map point 50, 60 times sngZoom, turned into screen coordinates. It
                             ' is sampled before any landmark fields are set.
                             Dim ptOnScreen As Point = frmTorreRioTop.frmMain.myMap.PointToScreen(New Point(CInt(50 * sngZoom), CInt(60 * sngZoom)))
                             Dim colBefore As Color = ftnScreenPixelSettled(ptOnScreen)
                             frm.txtLandMarkName.Text = "kitchen door"
                             frm.UpDnLocX.Value = 50
                             frm.UpDnLocY.Value = 60
                             frm.UpDnHeight.Value = 400
                             frm.UpDnValidX.Value = 30
                             frm.UpDnValidY.Value = 40
                             frm.UpDnValidWidth.Value = 70
                             frm.UpDnValidHeight.Value = 50
                             ' Drawn on the map where the editor places it, in the landmark's colour.
                             Dim colAfter As Color = ftnScreenPixelSettled(ptOnScreen, colBefore)
                             Assert.NotEqual(colBefore, colAfter)
                             Assert.True(colAfter.B > colAfter.R)
                             ' Save, then clear slot 120, then load, so any values found
                             ' afterwards can only have come from the file.
                             frmTorreRioTop.frmMain.mnuSaveSettings_Click(Nothing, Nothing)
                             tlmLandMarkArray(120) = Nothing
                             frmTorreRioTop.frmMain.mnuLoadSettings_Click(Nothing, Nothing)
                             Assert.Equal("kitchen door", tlmLandMarkArray(120).LandMarkName)
                             Assert.Equal(50, tlmLandMarkArray(120).LandMarkLocation.X)
                             Assert.Equal(60, tlmLandMarkArray(120).LandMarkLocation.Y)
                             Assert.Equal(400, tlmLandMarkArray(120).intLandMarkHeight)
                             Assert.Equal(New Rectangle(30, 40, 70, 50), tlmLandMarkArray(120).LandMarkValidRegion)
                             ' Choosing it again shows what was loaded.
                             frm.UpDnLandMark.Value = 0
                             frm.UpDnLandMark.Value = 120
                             Assert.Equal("kitchen door", frm.txtLandMarkName.Text)
                             Assert.Equal(70D, frm.UpDnValidWidth.Value)
                             frm.OK_Button.PerformClick()
                         End Sub)
        Finally
            File.WriteAllText(frmTorreRioTop.strDefaultSettingsFile, strSettings)
            tlmLandMarkArray = tlmSaved
        End Try
    End Sub

    <Fact>
    Public Sub Objects_EditedSavedLoadedBackAndSelectedByTheArmsFetch()
        UiThread.EnsureStarted()
        Dim strSettings As String = File.ReadAllText(frmTorreRioTop.strDefaultSettingsFile)
        ' The same save, clear and load cycle as for landmarks. The object array, the settings
        ' file and boolStop are all restored.
        Dim taoSaved() As frmArm.typeArmObject = CType(frmArm.taoObjectArray.Clone(), frmArm.typeArmObject())
        Dim boolStopSaved As Boolean = boolStop
        Try
            UiThread.Run(Sub()
                             Dim frm = My.MyProject.Forms.frmObjects
                             frm.Show()
                             frm.UpDnObject.Value = 30
                             frm.txtObjectName.Text = "coffee cup"
                             frm.UpDnLocX.Value = 120
                             frm.UpDnLocY.Value = 90
                             frm.UpDnHeight.Value = 750
                             frm.UpDnOrientation.Value = 270
                             frm.UpDnRotation.Value = -45
                             frm.UpDnGripOffsetZ.Value = 12
                             frmTorreRioTop.frmMain.mnuSaveSettings_Click(Nothing, Nothing)
                             ' Clearing slot 30 before loading proves the checked values are read
                             ' back from the saved settings.
                             frmArm.taoObjectArray(30) = Nothing
                             frmTorreRioTop.frmMain.mnuLoadSettings_Click(Nothing, Nothing)
                             With frmArm.taoObjectArray(30)
                                 Assert.Equal("coffee cup", .strName)
                                 Assert.Equal(120, .tmcLocation.X)
                                 Assert.Equal(90, .tmcLocation.Y)
                                 Assert.Equal(750, .intObjectHeight)
                                 Assert.Equal(270, .intOrientation)
                                 Assert.Equal(-45, .intRotation)
                                 Assert.Equal(12, .intGripOffsetZ_mm)
                             End With
                             frm.UpDnObject.Value = 0
                         End Sub)
            ' The fetch (get object 999 30 ...) run off the UI thread, as when the arm window is not
            ' open: the editor shown selects the object fetched. With no scanner the errand stops.
            Dim thdFetch As New Thread(Sub() My.MyProject.Forms.frmArm.subDeliverObjectToDestination(999, 30, tbpBotPose))
            ' The fetch must return within 30 s. With no scanner it stops the errand, but the
            ' editor must already show object 30.
            thdFetch.Start()
            Assert.True(thdFetch.Join(30000))
            Assert.True(UiThread.WaitFor(Function() My.MyProject.Forms.frmObjects.UpDnObject.Value = 30 And
                                             My.MyProject.Forms.frmObjects.txtObjectName.Text = "coffee cup"))
            UiThread.Run(Sub() My.MyProject.Forms.frmObjects.OK_Button.PerformClick())
        Finally
            File.WriteAllText(frmTorreRioTop.strDefaultSettingsFile, strSettings)
            frmArm.taoObjectArray = taoSaved
            boolStop = boolStopSaved
        End Try
    End Sub

    ''' <summary>
    ''' The pixel once the windows have been shown and painted (a window shown first is mapped and
    ''' painted a little later); with colOther, once it differs from that colour or after 5 s.
    ''' </summary>
    Private Shared Function ftnScreenPixelSettled(ptOnScreen As Point, Optional colOther As Color? = Nothing) As Color
        ' The deadline is 5 s when waiting for a change and 1 s otherwise. DoEvents pumps the
        ' pending paint messages, because this runs on the UI thread, which would otherwise not
        ' paint while polling.
        Dim dtEnd As DateTime = Now.AddSeconds(If(colOther.HasValue, 5, 1))
        Dim colPixel As Color
        Do
            Application.DoEvents()
            Thread.Sleep(50)
            colPixel = ftnScreenPixel(ptOnScreen)
        Loop Until Now > dtEnd OrElse (colOther.HasValue AndAlso colPixel <> colOther.Value)
        Return colPixel
    End Function

    Private Shared Function ftnScreenPixel(ptOnScreen As Point) As Color
        ' Copies one screen pixel into a 1 by 1 bitmap and reads it back.
        Using bmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(ptOnScreen, Point.Empty, New Size(1, 1))
            End Using
            Return bmp.GetPixel(0, 0)
        End Using
    End Function

End Class
