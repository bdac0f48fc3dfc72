''' <summary>
''' Landmark editor (Configure, Landmarks): edits tlmLandMarkArray one landmark at a time.
''' </summary>
Public Class frmLandMarkEdit

End Class
