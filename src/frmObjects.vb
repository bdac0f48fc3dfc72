''' <summary>
''' Object editor (Configure, Objects): objects are items which may be picked up by an arm equipped
''' robot. UpDnObject chooses the object of frmArm.taoObjectArray being edited.
''' </summary>
Public Class frmObjects

End Class
